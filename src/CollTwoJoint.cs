/*
 * Keeps a collision circle, rectangle or line attached to one or two joints. With two joints the
 * shape turns with the direction from the first joint to the second; with one joint it turns with
 * the first joint's angle. In both cases the offset and size are scaled by the first joint's
 * scale, and flipped (negative) scale axes change the angles used. The Bind overloads convert
 * world pos, angle and scale into this local form so the Pos and Angle getters give back the same
 * world values, and Unbind bakes them back. Save and Load add the second joint's id after the base
 * data.
 */
using System;
using System.IO;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Content;
using Microsoft.Xna.Framework.Graphics;

public class CollTwoJoint : CollNode
{
    /// <summary>
    /// Second joint. Only its position is used, through BindTwoAngle.
    /// </summary>
    protected Joint bindJointTwo;
    /// <summary>
    /// Second joint id as read by Load, with -1 meaning none. Nothing in this class turns it back
    /// into bindJointTwo.
    /// </summary>
    protected int loadedBindJointTwoId = -1;
    /// <summary>
    /// World position cached by each read of Pos and drawn by DebugDrawSelected and the origin
    /// marker.
    /// </summary>
    protected Vector2 drawPos = new Vector2(0, 0);

    public override Joint BindJointTwo
    {
        get { return bindJointTwo; }
        set { bindJointTwo = value; }
    }

    public override int BindJointTwoId
    {
        get { if (bindJointTwo != null) return bindJointTwo.id; else return -1; }
    }

    public override int LoadedBindJointTwoId
    {
        set { loadedBindJointTwoId = value; }
        get { return loadedBindJointTwoId; }
    }

    public override Vector2 DrawPos
    {
        get { return drawPos; }
    }

    public override Vector2 Pos
    {
        get
        {
            if (bindJoint != null && bindJointTwo != null)
            {
                // Flipped axes change the joint-to-joint angle: both flipped adds a half turn, X
                // alone mirrors it to π minus the angle, and Y alone negates it. Example: a second
                // joint straight along +X gives 0, which becomes π when the X scale is -1.
                float newAngle = BindTwoAngle();

                if (bindJoint.drawInfo.scale.X < 0 && bindJoint.drawInfo.scale.Y < 0)
                {
                    newAngle += (float)Math.PI;
                }
                else if (bindJoint.drawInfo.scale.X < 0)
                {
                    newAngle = (-newAngle + (float)Math.PI);
                }
                else if (bindJoint.drawInfo.scale.Y < 0)
                {
                    newAngle = (-newAngle);
                }

                // The joint scale multiplies the rotated offset component by component, so a joint
                // scale of (2,2) doubles the distance from the first joint.
                Vector2 newOffset = bindJoint.drawInfo.scale * MathHelp.RotateVector(pos, newAngle);
                drawPos = newOffset + bindJoint.drawInfo.pos;

                return drawPos;
            }
            else if (bindJoint != null)
            {
                // With only the first joint, its own angle is used with no flip adjustment, unlike
                // the two-joint branch.
                float newAngle = bindJoint.drawInfo.angle;

                Vector2 newOffset = bindJoint.drawInfo.scale * MathHelp.RotateVector(pos, newAngle);

                drawPos = newOffset + bindJoint.drawInfo.pos;

                return drawPos;
            }
            else
            {
                drawPos = base.Pos;
                return drawPos;
            }
        }
        set
        {
            // Assignments are dropped while either joint is set.
            if (bindJoint != null || bindJointTwo != null)
            {
                //nothing
            }
            else
            {
                base.Pos = value;
            }
        }
    }

    /// <summary>
    /// Direction of the line from the first joint to the second, in radians from -π to π. It is 0
    /// when a joint is missing, and also when both joints sit on one point, since Math.Atan2(0, 0)
    /// is 0. Example: joints at (0,0) and (0,10) give π/2.
    /// </summary>
    protected float BindTwoAngle()
    {
        if (bindJoint != null && bindJointTwo != null)
        {
            Vector2 diff = bindJointTwo.drawInfo.pos - bindJoint.drawInfo.pos;
            return (float)Math.Atan2(diff.Y, diff.X);
        }
        return 0;
    }

    public override float Angle
    {
        get
        {
            if (bindJoint != null && bindJointTwo != null)
            {
                float newAngleOffset = BindTwoAngle();
                float newAngle = angle + newAngleOffset;

                // Exactly one flipped axis mirrors the shape, so the local angle is reversed
                // before the joint-to-joint angle is added. Example: local angle 0.2,
                // joint-to-joint angle 0, X scale -1 and Y scale 1 give π - 0.2.
                if ((bindJoint.drawInfo.scale.X < 0) ^ (bindJoint.drawInfo.scale.Y < 0))
                {
                    newAngle = (float)Math.PI + (-angle + newAngleOffset);
                }
                
                return newAngle;
            }
            else if (bindJoint != null)
            {
                float newAngle = angle + bindJoint.drawInfo.angle;

                // Here the whole sum is reversed, not only the local angle. Bind(Joint) inverts
                // this form.
                if ((bindJoint.drawInfo.scale.X < 0) ^ (bindJoint.drawInfo.scale.Y < 0))
                {
                    newAngle = (float)Math.PI - newAngle;
                }

                return newAngle;
            }
            else
            {
                return angle;
            }
        }
        set
        {
            // Only the first joint is checked here, while the Pos setter checks either joint.
            if (bindJoint != null)
            {
            }
            else
            {
                angle = value;
            }
        }
    }

    public override Vector2 Scale
    {
        get
        {
            // Both bound branches give the same result: size follows the first joint's scale only,
            // and the second joint has no effect on it.
            if (bindJoint != null && bindJointTwo != null)
            {
                return scale * bindJoint.drawInfo.scale;
            }
            else if (bindJoint != null)
            {
                return scale * bindJoint.drawInfo.scale;
            }
            else
            {
                return scale;
            }
        }
        set
        {
            if (bindJoint == null)
            {
                scale = value;
            }
        }
    }

    public CollTwoJoint(Vector2 startPos, string nodeName)
        : base(startPos, nodeName)
    {
        nodeType = NodeType.TWO_JOINT;
    }

    public override void Bind(Joint newJoint)
    {
        BindJoint = newJoint;

        // Inverts the single-joint Pos getter in reverse order: subtract the joint position,
        // divide by the joint scale, then rotate by the negative joint angle.
        Vector2 jointPos = this.pos - bindJoint.drawInfo.pos;
        jointPos /= newJoint.drawInfo.scale;
        this.pos = MathHelp.RotateVector(jointPos, -bindJoint.drawInfo.angle);

        // The Angle getter reverses the local angle under an odd number of flipped axes.
        if ((bindJoint.drawInfo.scale.X < 0) ^ (bindJoint.drawInfo.scale.Y < 0))
        {
            // Solving π - (angle + J) = world angle for the local angle gives π - world - J.
            // Example: world 0.5 and joint angle 0.1 give π - 0.6.
            angle = (float)Math.PI - angle - bindJoint.drawInfo.angle;
        }
        else
        {
            angle -= bindJoint.drawInfo.angle;
        }
        // Dividing by the joint scale, negative axes included, keeps the product in the Scale
        // getter equal to the current size.
        scale /= bindJoint.drawInfo.scale;
    }

    public override void Rebind(Joint newJoint, Scene parentScene)
    {
        // Swaps the joint without conversion, so the stored local values now apply relative to the
        // new joint.
        BindJoint = newJoint;
    }

    /// <summary>
    /// Uses the joint-to-joint angle instead of the first joint's own angle, adjusted for flipped
    /// axes as the Pos and Angle getters do for the two-joint case.
    /// </summary>
    public override void Bind(Joint newJoint, Joint newJointTwo)
    {
        // Both joints are set before BindTwoAngle is called, because with either one missing it
        // returns 0.
        BindJoint = newJoint;
        BindJointTwo = newJointTwo;

        float newAngle = BindTwoAngle();
        if (bindJoint.drawInfo.scale.X < 0 && bindJoint.drawInfo.scale.Y < 0)
        {
            newAngle += (float)Math.PI;
        }
        else if (bindJoint.drawInfo.scale.X < 0)
        {
            newAngle = (-newAngle + (float)Math.PI);
        }
        else if (bindJoint.drawInfo.scale.Y < 0)
        {
            newAngle = (-newAngle);
        }

        // Inverts the two-joint Pos getter: divide by the joint scale, then rotate by the negated
        // flip-adjusted angle from above.
        Vector2 jointPos = this.pos - bindJoint.drawInfo.pos;
        jointPos /= newJoint.drawInfo.scale;
        this.pos = MathHelp.RotateVector(jointPos, -newAngle);

        // The Angle getter reverses the local angle under an odd number of flipped axes.
        if ((bindJoint.drawInfo.scale.X < 0) ^ (bindJoint.drawInfo.scale.Y < 0))
        {
            // Solving π - angle + B = world angle for the local angle gives π - world + B, where B
            // is the joint-to-joint angle.
            angle = (float)Math.PI - angle + BindTwoAngle();
        }
        else
        {
            angle -= BindTwoAngle();
        }
        scale /= bindJoint.drawInfo.scale;
    }

    public override void Rebind(Joint newJoint, Joint newJointTwo, Scene parentScene)
    {
        BindJoint = newJoint;
        BindJointTwo = newJointTwo;
    }

    public override void DuplicateBind(AnimNode source, Joint oldJoint, Joint oldJointTwo)
    {
        // Ignores the joints passed in and binds to the source's own joints, copying the local
        // values as they are.
        CollTwoJoint cJointSource = (CollTwoJoint)source;
        DuplicateBindInternal(source, cJointSource.BindJoint, cJointSource.BindJointTwo);
    }

    public override void DuplicateBindWithinTree(AnimNode source, Joint oldJoint, Joint oldJointTwo)
    {
        Joint useJointTwo = null;
        // Each old joint's copyJustMade is used. When there is no old second joint, only the first
        // joint is mapped.
        if (oldJointTwo != null)
        {
            useJointTwo = oldJointTwo.copyJustMade;
        }

        DuplicateBindInternal(source, oldJoint.copyJustMade, useJointTwo);
    }

    private void DuplicateBindInternal(AnimNode source, Joint useJointOne, Joint useJointTwo)
    {
        CollTwoJoint cJointSource = (CollTwoJoint)source;

        bindJoint = useJointOne;
        // A null second joint leaves whatever bindJointTwo already held rather than clearing it.
        if (useJointTwo != null)
        {
            bindJointTwo = useJointTwo;
        }
        pos = cJointSource.pos;
        angle = cJointSource.angle;
        scale = cJointSource.scale;
    }

    public override void Unbind()
    {
        // World values are read while both joints are still set. Clearing them first would make
        // the getters return the raw local values.
        pos = Pos;
        angle = Angle;
        scale = Scale;
        BindJoint = null;
        BindJointTwo = null;
    }

    #region helper stuff
    #region debug draw
    public override void DebugDraw(DebugDraw ddraw)
    {
        if (drawOn)
        {
            if (style == Style.CIRCLE)
            {
                // Circles draw with Radius, while the selection outline uses Abs(HalfSizeX). A
                // style other than these three draws no shape.
                ddraw.DrawCircle(Pos, Radius, collNodeColor);
            }
            else if (style == Style.RECTANGLE)
            {
                ddraw.DrawRect(Pos, System.Math.Abs(HalfSizeX), System.Math.Abs(HalfSizeY), Angle, collNodeColor);
            }
            else if (style == Style.LINE)
            {
                ddraw.DrawLine(Pos, EndPos, collNodeColor);
            }

            if (Selected)
            {
                DebugDrawSelected(ddraw);
            }

            // Marks the node's origin at the position cached by the Pos reads above.
            ddraw.DrawRect(drawPos, 1, 1, 0, collNodeColor);

            if (BindJoint != null)
            {
                DebugDrawConnect(ddraw, bindJoint, bindNodeColor);
            }

            if (BindJointTwo != null)
            {
                // Each bound joint gets its own connecting line.
                DebugDrawConnect(ddraw, BindJointTwo, bindNodeColor);
            }
        }
    }

    public override void DebugDrawGame(DebugDraw ddraw)
    {
        if (drawOn)
        {
            if (style == Style.CIRCLE)
            {
                ddraw.DrawCircle(Pos, Radius, collNodeColor);
            }
            else if (style == Style.RECTANGLE)
            {
                ddraw.DrawRect(Pos, System.Math.Abs(HalfSizeX), System.Math.Abs(HalfSizeY), Angle, collNodeColor);
            }
            else if (style == Style.LINE)
            {
                ddraw.DrawLine(Pos, EndPos, collNodeColor);
            }
        }
    }

    /// <summary>
    /// Draws the same shapes as DebugDrawGame. Neither draws the selection, the origin marker or
    /// the joint lines.
    /// </summary>
    public override void DebugDrawLevEditor(DebugDraw ddraw)
    {
        if (drawOn)
        {
            if (style == Style.CIRCLE)
            {
                ddraw.DrawCircle(Pos, Radius, collNodeColor);
            }
            else if (style == Style.RECTANGLE)
            {
                ddraw.DrawRect(Pos, System.Math.Abs(HalfSizeX), System.Math.Abs(HalfSizeY), Angle, collNodeColor);
            }
            else if (style == Style.LINE)
            {
                ddraw.DrawLine(Pos, EndPos, collNodeColor);
            }
        }
    }

    public override void DebugDrawSelected(DebugDraw ddraw)
    {
        if (style == Style.CIRCLE)
        {
            // Relies on drawPos having been refreshed by an earlier Pos read, as DebugDraw does
            // before calling this.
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
            // Every style other than circle, lines included, takes the rectangle test below using
            // the half sizes.
            if (style == Style.CIRCLE)
            {
                Vector2 diff = Pos - Editor.MouseScreenPos();
                float len = diff.Length();
                // Circle hit test in world units: the mouse's half size in pixels is divided by
                // zoom.
                if (len < Radius + gameMouse.halfSize.X / camInfo.Zoom)
                    return true;
                else
                    return false;
            }
            else
            {
                // Pos and the half size are multiplied by zoom so they are in screen-sized units,
                // matching the mouse's half size, which is passed unscaled.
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

    #region save and load
    public override void Save(FileStream fs, float version)
    {
        base.Save(fs,version);

        // The extra line goes after the base data, so Load must read the base first. -1 marks no
        // second joint, the same value BindJointTwoId gives.
        if (bindJointTwo == null)
        {
            AddTextLine(fs, (-1).ToString());
        }
        else
        {
            AddTextLine(fs, bindJointTwo.id.ToString());
        }
    }

    public override void Load(ByteArray sr, float version, ContentManager contentMan)
    {
        base.Load(sr, version, contentMan);

        // Only the id is kept here; the joint reference is not set.
        loadedBindJointTwoId = ReadInt(sr);
    }
    #endregion
}
