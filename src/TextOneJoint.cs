using System;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;    //Gamepad
using Microsoft.Xna.Framework.Content;

/// <summary>
/// Text label bound to at most one joint; while bound, pos, angle, scale, tint and alpha are stored
/// relative to that joint.
/// </summary>
public class TextOneJoint : TextNode
{
    protected Vector2 drawPos;
    public override Vector2 DrawPos
    {
        get { return drawPos; }
    }

    public override Vector2 Pos
    {
        get
        {
            //If this node is us
            if(bindJoint != null)
            {
                // Local offset is rotated by the joint angle, then scaled, then moved to the
                // joint, so the label orbits and stretches with it.
                Vector2 vertOfs = MathHelp.RotateVector(pos, bindJoint.drawInfo.angle);
                drawPos = vertOfs*bindJoint.drawInfo.scale + bindJoint.drawInfo.pos;
                return drawPos;
            }
            //We are not drawn relative
            else
            {
                // Unbound nodes cache the absolute position so DrawPos stays current either way.
                drawPos = base.Pos;
                return base.Pos;
            }
        }
        set
        {
            //If this node is us
            if (bindJoint != null)
            {
                //Ignore pos changes
            }//if
            //We are not drawn relative
            else
            {
                // While bound, writes are dropped because pos holds a joint-relative offset, not a
                // world position.
                base.Pos = value;
            }//else
        }//set
    }//Pos

    public TextOneJoint( Vector2 startPos, string nodeName ) : base( startPos, nodeName)
    {
        nodeType = NodeType.ONE_JOINT;
    }//constructor

    public override void Bind( Joint newJoint )
    {
        // The property setter runs first so bindJoint is non-null for the lines below; a null
        // joint would throw here.
        BindJoint = newJoint;

        //Make our vertex position relative to the joint

        Vector2 vertOfs = (pos - bindJoint.drawInfo.pos) / bindJoint.drawInfo.scale;
        // Inverse of the Pos getter: undo the joint scale above and the joint angle here, so the
        // label keeps its on-screen place at bind time.
        pos = MathHelp.RotateVector(vertOfs, -bindJoint.drawInfo.angle);
        angle = angle - bindJoint.drawInfo.angle;
        // Scale is divided, matching the multiply in Pos; a zero joint scale component gives
        // infinity.
        scale = scale / bindJoint.drawInfo.scale;
        // Tint and alpha are stored as differences from the joint's values.
        tint = tint - bindJoint.drawInfo.tint;
        alpha = alpha - bindJoint.drawInfo.alpha;
    }//Bind

    public override void DuplicateBind(AnimNode source, Joint newJoint)
    {
        // Only the joint reference is copied; the relative values are expected to come from the
        // source already.
        bindJoint = newJoint;
    }//DuplicateBind

    public override void Unbind()
    {
        //Preserve our current position
        pos = Pos;
        angle = Angle;
        tint = Tint;
        alpha = Alpha;
        scale = Scale;
        // Cleared last, since the getters above still need the joint.
        BindJoint = null;
    }//Unbind

    public override void Rebind(Joint newJoint, Scene parentScene)
    {
        BindJoint = newJoint;
        // Only colour is made relative again; position, angle and scale are assumed to be loaded
        // already relative.
        tint = tint - bindJoint.drawInfo.tint;
        alpha = alpha - bindJoint.drawInfo.alpha;
    }//Rebind

    public override void DebugDraw(DebugDraw ddraw)
    {
        ddraw.DrawRect(Pos, HalfSizeX, HalfSizeY, Angle, Tint);
        if (Selected == true)
        {
            DebugDrawSelected(ddraw);
        }//if
    }//DrawDebug

    public override void DebugDrawSelected(DebugDraw ddraw)
    {
        ddraw.DrawRect(Pos, HalfSizeX + AnimNode.selectedRad, HalfSizeY + AnimNode.selectedRad, Angle, AnimNode.colorSelected);
    }//DebugDrawSelected

    public override void Draw(GraphicsDeviceManager graphics, CamInfo camInfo)
    {
        base.Draw( graphics, camInfo);
    }//Draw

    public override bool MouseTouching(GameMouse gameMouse, CamInfo camInfo)
    {
        //First check if we're draw on or not
        if (drawOn == true)
        {
            Vector2 drawRect = new Vector2(Math.Abs(HalfSizeX), Math.Abs(HalfSizeY));
            CollHit hit = new CollHit();
            // Hit box is the label's half size, absolute in case it is flipped, zoomed, tested
            // against the editor's mouse position, zoomed the same way.
            return CollHelp.RectRectHit(Pos * camInfo.Zoom, drawRect * camInfo.Zoom,
                                        Angle, Editor.MouseScreenPos() * camInfo.Zoom, gameMouse.halfSize, 0, false, hit, 0);
        }//if
        else
            return false;
    }//CheckMouseInside
}//TextOneJoint
