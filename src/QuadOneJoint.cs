using System;
using System.Linq;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;    //Gamepad
using Microsoft.Xna.Framework.Content;

/// <summary>
/// Quad that follows at most one joint in position, angle and scale.
/// </summary>
public class QuadOneJoint : Quad
{
    protected Vector2 drawPos;
    public override Vector2 DrawPos
    {
        get { return drawPos; }
    }

    //Distance you are from your points of rotation
    public override Vector2 Pos
    {
        get
        {
            //If this node is us
            if(bindJoint != null)
            {
                // Same transform as the text node's Pos but without scaling by the joint.
                Vector2 vertOfs = MathHelp.RotateVector(pos, bindJoint.drawInfo.angle);
                drawPos = vertOfs + bindJoint.drawInfo.pos;
                return drawPos;
            }
            //We are not drawn relative
            else
            {
                drawPos = base.Pos;
                return drawPos;
            }
        }//get
        set
        {
            //If this node is us
            if(bindJoint != null)
            {
                //Ignore pos changes
            }//if
            //We are not drawn relative
            else
            {
                base.Pos = value;
            }//else
        }//set
    }//Pos

    public QuadOneJoint(Scene newDrawNode, Vector2 startPos, string nodeName,
                        GraphicsDeviceManager graphics,
                        string newFileName, string loadFilePathName,
                        ContentManager contentMan, FileMan fileMan,
                        Matrix worldMatrix, Matrix viewMatrix, Matrix projectionMatrix)
        : base(newDrawNode, startPos, nodeName, graphics, newFileName, loadFilePathName, contentMan, fileMan, worldMatrix, viewMatrix, projectionMatrix)
    {
        nodeType = NodeType.ONE_JOINT;
    }//constructor

    public override void Bind(Joint newJoint)
    {
        BindJoint = newJoint;

        //Make our vertex position relative to the joint

        Vector2 vertOfs = pos - bindJoint.drawInfo.pos;
        pos = MathHelp.RotateVector(vertOfs, -bindJoint.drawInfo.angle);
        angle = angle - bindJoint.drawInfo.angle;
        // Scale is stored as a ratio to the joint's, as in TextOneJoint, since Scale multiplies
        // the joint's back in.
        scale = scale / bindJoint.drawInfo.scale;
    }//Bind

    public override void DuplicateBind(AnimNode source, Joint oldJoint)
    {
        //Assume we got bound alreacy
        QuadOneJoint sourceQuad = (QuadOneJoint)source;
        // The copy stays bound to the source's joint, not to a duplicated one.
        this.bindJoint = sourceQuad.BindJoint;

        //Just set our image diff to his
        for (int i = 0; i < 1; i++)
        {
            vertOffset[i].joint = bindJoint;
            vertOffset[i].pos = sourceQuad.vertOffset[i].pos;
            vertOffset[i].angle = sourceQuad.vertOffset[i].angle;
            vertOffset[i].scale = sourceQuad.vertOffset[i].scale;
            vertOffset[i].tint = sourceQuad.vertOffset[i].tint;
            vertOffset[i].alpha = sourceQuad.vertOffset[i].alpha;
        }//for i

        pos = sourceQuad.pos;
        tint = sourceQuad.tint;
        alpha = sourceQuad.alpha;
    }//DuplicateBind

    public override void Unbind()
    {
        //Preserve our current position
        pos = Pos;
        angle = Angle;
        scale = Scale;
        tint = Tint;
        alpha = Alpha;
        BindJoint = null;
    }//Unbind

    public override void DebugDraw(DebugDraw ddraw)
    {
        if (DrawOn == true)
        {
            ddraw.DrawRect(Pos, Math.Abs( HalfSizeX ), Math.Abs( HalfSizeY ), Angle, AnimNode.colorWireframe);

            if (Selected == true)
            {
                DebugDrawSelected(ddraw);
            }//if

            if (bindJoint != null)
            {
                DebugDrawConnect(ddraw, bindJoint, bindNodeColor);
            }//if
        }//if
    }//DebugDraw

    public override void DebugDrawSelected(DebugDraw ddraw)
    {
        if (DrawOn == true)
        {
            // Uses the cached drawPos, so Pos must have been read since the joint last moved.
            ddraw.DrawRect(drawPos, Math.Abs(HalfSizeX) + AnimNode.selectedRad, Math.Abs(HalfSizeY) + AnimNode.selectedRad, Angle, colorSelected);

            DebugDrawAxes(ddraw);
        }//if
    }//DebugDrawSelected

    /// <summary>
    /// Gives the share of the texture used when its size is padded up to the next power of two, for
    /// example 100 gives 100 / 128 = 0.78125; setScale is left as it was for powers of two and for
    /// sizes of 4096 and above.
    /// </summary>
    public static void FindIntelScale(ref float setScale, int checkSize)
    {
        //Make sure we are a power of two
        int powerTest = checkSize;
        // Halves down to 1; an odd value on the way means the size is not a power of two and
        // powerTest is set to 0.
        while (powerTest > 1)
        {
            if ((powerTest & 1) == 1)
            {
                powerTest = 0;
                break;
            }//if
            powerTest /= 2;
        }//while

        // Only exact powers of two, 1 included, reach 1 here.
        if (powerTest == 1)
        {
            //Perfect!
            return;
        }//if 1

        if (checkSize < 16)
        {
            //Our texture will by scaled up to 16
            setScale = (float)checkSize / 16;
            return;
        }//if < 16

        if (checkSize < 32)
        {
            //Our texture will by scaled up to 32
            setScale = (float)checkSize / 32;
            return;
        }//if < 32

        if (checkSize < 64)
        {
            //Our texture will by scaled up to 64
            setScale = (float)checkSize / 64;
            return;
        }//if < 64

        if (checkSize < 128)
        {
            //Our texture will by scaled up to 128
            setScale = (float)checkSize / 128;
            return;
        }//if < 128

        if (checkSize < 256)
        {
            //Our texture will by scaled up to 256
            setScale = (float)checkSize / 256;
            return;
        }//if < 256

        if (checkSize < 512)
        {
            //Our texture will by scaled up to 512
            setScale = (float)checkSize / 512;
            return;
        }//if < 512

        if (checkSize < 1024)
        {
            //Our texture will by scaled up to 1024
            setScale = (float)checkSize / 1024;
            return;
        }//if < 1024

        if (checkSize < 2048)
        {
            //Our texture will by scaled up to 2048
            setScale = (float)checkSize / 2048;
            return;
        }//if < 2048

        if (checkSize < 4096)
        {
            //Our texture will by scaled up to 4096
            setScale = (float)checkSize / 4096;
            return;
        }//if < 4096
    }//FindIntelScale

    //Send verts to byte array, and actually add to byte array to be drawn
    public override void SetVerts(Vector2 ofsPos, float zoom)
    {
        // Sends the vertex array to the GPU buffer; no vertex maths is done here.
        vertexBuffer.SetData(quadVertices);
    }//SetVerts
}//QuadOneJoint
