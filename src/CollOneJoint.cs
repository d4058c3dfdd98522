/*
 * Keeps a collision circle or rectangle attached to one joint. While it is bound, pos, angle and
 * scale are stored relative to the joint, and the Pos getter turns pos into a world point by
 * rotating it by the joint's angle and adding the joint's position. Bind converts world values
 * into that local form, and Unbind reads the world values back before clearing the joint. The
 * duplicate methods copy the local values across unchanged. Each read of Pos also refreshes
 * drawPos, which the selection outline and the origin marker draw from.
 */
using System;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Content;
using Microsoft.Xna.Framework.Graphics;

/// <summary>
/// Collision shape that follows a single joint's position and rotation. Unlike CollTwoJoint, its
/// offset ignores the joint's scale; its size follows it, as CollNode's Scale getter does.
/// </summary>
public class CollOneJoint : CollNode
{
    /// <summary>
    /// World position cached by each read of Pos. It is only as current as the last Pos read, so
    /// code that draws from it must read Pos first in the same frame.
    /// </summary>
    protected Vector2 drawPos;

    public override Vector2 DrawPos
    {
        get { return drawPos; }
    }

    public override Vector2 Pos
    {
        get
        {
            if (bindJoint != null)
            {
                Vector2 newPos = MathHelp.RotateVector(pos, bindJoint.drawInfo.angle);
                drawPos = newPos + bindJoint.drawInfo.pos;
                return drawPos;
            }
            else
            {
                drawPos = base.Pos;
                return base.Pos;
            }
        }
        set
        {
            // While bound, the world position comes only from the joint, so assignments are
            // dropped until Unbind.
            if (bindJoint != null)
            {
                //nothing
            }
            else
            {
                base.Pos = value;
            }
        }
    }

    public CollOneJoint(Vector2 startPos, string nodeName)
        : base(startPos, nodeName)
    {
        nodeType = NodeType.ONE_JOINT;
    }

    /// <summary>
    /// Moves the current position, angle and scale into joint-local space so binding keeps the
    /// shape in place.
    /// </summary>
    public override void Bind(Joint newJoint)
    {
        // The joint must be assigned before the lines below read bindJoint. The steps invert the
        // Pos getter: subtract the joint position, then rotate by the negative joint angle, so Pos
        // returns the same world point right after binding.
        BindJoint = newJoint;

        Vector2 jointPos = pos - bindJoint.drawInfo.pos;
        pos = MathHelp.RotateVector(jointPos, -bindJoint.drawInfo.angle);

        angle -= bindJoint.drawInfo.angle;
        scale /= bindJoint.drawInfo.scale;
    }

    public override void Rebind(Joint newJoint, Scene parentScene)
    {
        // Swaps the joint without converting anything. The stored local pos, angle and scale are
        // kept, so the shape takes the same offset from the new joint.
        BindJoint = newJoint;
    }

    #region bind and draw stuff
    /// <summary>
    /// Both DuplicateBind overloads ignore the joints passed in and bind to the source's own joint,
    /// copying the local values as they are.
    /// </summary>
    public override void DuplicateBind(AnimNode source, Joint oldJoint, Joint oldJointTwo)
    {
        CollOneJoint cJointSource = (CollOneJoint)source;
        DuplicateBindInternal(source, cJointSource.BindJoint);
    }

    public override void DuplicateBind(AnimNode source, Joint oldJoint)
    {
        CollOneJoint cJointSource = (CollOneJoint)source;
        DuplicateBindInternal(source, cJointSource.BindJoint);
    }

    public override void DuplicateBindWithinTree(AnimNode source, Joint oldJoint, Joint oldJointTwo)
    {
        // copyJustMade on the old joint is used as the joint to follow, so the copy follows that
        // joint rather than the source's.
        DuplicateBindInternal(source, oldJoint.copyJustMade);
    }

    private void DuplicateBindInternal(AnimNode source, Joint useJointOne)
    {
        CollOneJoint cJointSource = (CollOneJoint)source;

        // The values are copied as stored, with no world-to-local conversion.
        bindJoint = useJointOne;
        pos = cJointSource.pos;
        angle = cJointSource.angle;
        scale = cJointSource.scale;
    }

    /// <summary>
    /// Bakes the world position, angle and scale before unbinding.
    /// </summary>
    public override void Unbind()
    {
        // All three are read while the joint is still set. Clearing it first would make the
        // getters return the raw joint-local values.
        pos = Pos;
        angle = Angle;
        scale = Scale;
        BindJoint = null;
    }

    #region helper stuff
    #region debug draw
    public override void DebugDraw(DebugDraw ddraw)
    {
        if (drawOn)
        {
            if (style == Style.CIRCLE)
            {
                // Absolute values keep the drawn size positive when the half sizes come out
                // negative.
                ddraw.DrawCircle(Pos, System.Math.Abs(HalfSizeX), collNodeColor);
            }
            else
            {
                ddraw.DrawRect(Pos, System.Math.Abs(HalfSizeX), System.Math.Abs(HalfSizeY), Angle, collNodeColor);
            }

            if (Selected)
            {
                DebugDrawSelected(ddraw);
            }

            // Marks the node's origin with a 1-unit square at the position cached by the Pos reads
            // above.
            ddraw.DrawRect(drawPos, 1, 1, 0, collNodeColor);

            if (bindJoint != null)
            {
                DebugDrawConnect(ddraw, bindJoint, bindNodeColor);
            }
        }
    }

    public override void DebugDrawGame(DebugDraw ddraw)
    {
        if (drawOn)
        {
            if (style == Style.CIRCLE)
            {
                ddraw.DrawCircle(Pos, System.Math.Abs(HalfSizeX), collNodeColor);
            }
            else
            {
                ddraw.DrawRect(Pos, System.Math.Abs(HalfSizeX), System.Math.Abs(HalfSizeY), Angle, collNodeColor);
            }
        }
    }

    public override void DebugDrawSelected(DebugDraw ddraw)
    {
        if (style == Style.CIRCLE)
        {
            // Draws at drawPos, so it depends on a Pos read earlier, as DebugDraw makes before
            // calling this. The outline is widened by selectedRad on each side.
            ddraw.DrawCircle(drawPos, System.Math.Abs(HalfSizeX) + selectedRad, colorSelected);
        }
        else
        {
            ddraw.DrawRect(drawPos, System.Math.Abs(HalfSizeX) + selectedRad, System.Math.Abs(HalfSizeY) + selectedRad, Angle, colorSelected);
        }

        DebugDrawAxes(ddraw);
    }
    #endregion

    #region mouse touching
    public override bool MouseTouching(GameMouse gameMouse, CamInfo camInfo)
    {
        if (drawOn)
        {
            if (style == Style.CIRCLE)
            {
                // Circle pick distance, compared in world units: the mouse's half size in pixels
                // is divided by zoom.
                Vector2 diff = Pos - Editor.MouseScreenPos();
                float len = diff.Length();
                if (len < System.Math.Abs(HalfSizeX) + gameMouse.halfSize.X / camInfo.Zoom)
                    return true;
                else
                    return false;
            }
            else
            {
                // Position and size are multiplied by zoom, so they are in screen-sized units that
                // match the mouse's pixel half size, which is passed unscaled.
                Vector2 halfSize = new Vector2(System.Math.Abs(HalfSizeX), System.Math.Abs(HalfSizeY));
                CollHit ch = new CollHit();
                return CollHelp.RectRectHit(
                    Pos * camInfo.Zoom, 
                    halfSize * camInfo.Zoom, Angle,
                    Editor.MouseScreenPos() * camInfo.Zoom, gameMouse.halfSize, 0, false, ch, 0);
            }
        }
        else
        {
            return false;
        }
    }
    #endregion
    #endregion
    #endregion
}
