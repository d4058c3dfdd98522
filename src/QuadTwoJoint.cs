/*
 * A textured sprite node bound to one or two skeleton joints, whose single vertex is recomputed
 * every frame from the joint it follows. Bind stores the sprite's position, angle, scale, tint and
 * alpha as differences from the nearest joint and sets pos to zero. Rebind and the DuplicateBind
 * methods restore those links after loading or copying, and Unbind turns the offsets back into
 * absolute values. SetVerts works through the joint transform to fill spritePos, spriteScale,
 * spriteAngle and one entry of quadVertices, then advances vertexIndex. Save and Load add the
 * second joint's id after the base node data.
 */
using System;
using System.Linq;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;    //Gamepad
using Microsoft.Xna.Framework.Content;
using System.IO;

public class QuadTwoJoint : Quad
{
    /// <summary>
    /// The second joint is set, together with bindJoint, by the two-joint Bind. The Pos and Angle
    /// getters use it only while bindJoint is also set.
    /// </summary>
    protected Joint bindJointTwo;
    public override Joint BindJointTwo
    {
        get { return bindJointTwo; }
        set { bindJointTwo = value; }
    }

    /// <summary>
    /// Returns -1 when there is no second joint, the same value loadedBindJointTwoId starts with.
    /// </summary>
    public override int BindJointTwoId
    {
        get
        {
            if (bindJointTwo != null)
                return bindJointTwo.id;
            else
                return -1;
        }
    }

    /// <summary>
    /// Load fills this id before any joint object is attached to this node; it stays -1 until Load
    /// or the setter changes it.
    /// </summary>
    protected int loadedBindJointTwoId = -1;
    public override int LoadedBindJointTwoId
    {
        get { return loadedBindJointTwoId; }
        set { loadedBindJointTwoId = value; }
    }

    public override Texture2D SetTexture
    {
        set
        {
            //Set member
            base.SetTexture = value;

            // The field is assigned directly after the base setter, so the width and height below
            // come from the texture just passed in.
            texture = value;

            //If we got a valid texture, set halfSize to half the size (makes drawing easier)
            if (value != null)
            {
                // A 64 by 32 texture gives a halfSize of (32, 16). A null texture leaves the
                // previous halfSize in place.
                halfSize.X = 0.5f * texture.Width;
                halfSize.Y = 0.5f * texture.Height;
            }//if
        }//set
    }//SetTexture

    protected Vector2 drawPos;
    /// <summary>
    /// Returns the position cached by the last read of Pos, so it is out of date until Pos is read
    /// again after the joints move.
    /// </summary>
    public override Vector2 DrawPos
    {
        get { return drawPos; }
    }

    public override Vector2 Pos
    {
        get
        {
            // With both joints, the local offset is turned by the direction from the first joint
            // to the second instead of by a joint angle. It is still anchored at the first joint's
            // position.
            if (bindJoint != null && bindJointTwo != null)
            {
                float vertAngle = BindTwoAngle();
                Vector2 vertOfs = MathHelp.RotateVector(pos, vertAngle);
                drawPos = vertOfs + bindJoint.drawInfo.pos;
                return drawPos;
            }//if
            else if (bindJoint != null)
            {
                Vector2 vertOfs = MathHelp.RotateVector(pos, bindJoint.drawInfo.angle);
                drawPos = vertOfs + bindJoint.drawInfo.pos;
                return drawPos;
            }//else if
            else
            {
                // When unbound, the world position is the base value. Each branch caches its
                // result in drawPos for DrawPos.
                drawPos = base.Pos;
                return drawPos;
            }//else
        }//get
        set
        {
            // Writes are dropped while either joint is set, because pos then holds a
            // joint-relative offset, not a world position.
            if (bindJoint != null || bindJointTwo != null)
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

    /// <summary>
    /// Returns the angle of two joints
    /// </summary>
    /// <returns></returns>
    protected float BindTwoAngle()
    {
        if (bindJoint != null && bindJointTwo != null)
        {
            Vector2 diff = bindJointTwo.drawInfo.pos - bindJoint.drawInfo.pos;

            // Atan2 returns radians from -pi to pi. A second joint directly along +X from the
            // first gives 0, and one along +Y gives pi/2.
            return (float)Math.Atan2(diff.Y, diff.X);
        }//if

        // If either joint is missing the result is 0, so no extra rotation is added.
        return 0;
    }//BindTwoAngle

    public override float Angle
    {
        get
        {
            if (bindJoint != null && bindJointTwo != null)
            {
                float vertAngle = BindTwoAngle();
                return angle + vertAngle;
            }//if
            else if (bindJoint != null)
            {
                // Once bound, angle is kept relative, so the world angle adds the joint's angle;
                // for example, 0.2 local on a joint at 1.0 reads as 1.2.
                return angle + bindJoint.drawInfo.angle;
            }//else if
            else
            {
                return angle;
            }//else
        }//get
        set
        {
            // Only bindJoint blocks the write here, while the Pos setter also blocks it when
            // bindJointTwo is set.
            if (bindJoint != null)
            {
                //Ignore angle changes
            }//if
            //We are not drawn relative
            else
            {
                angle = value;
            }//else
        }//set
    }//Angle

    public QuadTwoJoint(Scene newDrawNode, Vector2 startPos, string nodeName,
                        GraphicsDeviceManager graphics, string newFileName,
                        string loadFilePathName,
                        ContentManager contentMan, FileMan fileMan,
                        Matrix worldMatrix, Matrix viewMatrix, Matrix projectionMatrix)
        : base(newDrawNode, startPos, nodeName, graphics, newFileName, loadFilePathName, contentMan, fileMan, worldMatrix, viewMatrix, projectionMatrix)
    {
        nodeType = NodeType.TWO_JOINT;
    }//constructor

    protected void CloseJointVertTest(Vector2 vert, Joint checkJoint, ref float closeDist, ref Joint closeJoint)
    {
        // Squared distances skip the square root but still rank the joints correctly, so closeDist
        // must be passed in as a squared value too.
        float dist = Vector2.DistanceSquared(checkJoint.drawInfo.pos, vert);
        if (dist < closeDist)
        {
            closeDist = dist;
            closeJoint = checkJoint;
        }//if dist
    }//CloseJointVertTest

    /// <summary>
    /// Single-joint binding. The vertex joint is set, and its offset and its angle, scale, tint and
    /// alpha differences from that joint are stored per vertex. For example, pos (10, 5) on a joint
    /// at (4, 1) stores an offset of (6, 2).
    /// </summary>
    public override void Bind(Joint newJoint)
    {
        //Pass to OneJoint
        BindJoint = newJoint;

        //Make our vertex position relative to the joint
        for (int i = 0; i < 1; ++i)
        {
            vertOffset[i].joint = bindJoint;

            Joint j = vertOffset[i].joint;
            vertOffset[i].pos = pos - j.drawInfo.pos;
            vertOffset[i].angle = vertOffset[i].angle - j.drawInfo.angle;
            vertOffset[i].scale = vertOffset[i].scale - j.drawInfo.scale;
            vertOffset[i].tint = vertOffset[i].tint - j.drawInfo.tint;
            vertOffset[i].alpha = vertOffset[i].alpha - j.drawInfo.alpha;
        }//for

        // The offset now carries the position. SetVerts still adds pos on top of the offset, so
        // later edits to pos act as an extra local shift.
        pos = Vector2.Zero;
        // Tint and alpha become differences from the joint's values. Unbind adds the joint's
        // values back, so binding and then unbinding with an unchanged joint returns the original
        // tint and alpha.
        tint = tint - bindJoint.drawInfo.tint;
        alpha = alpha - bindJoint.drawInfo.alpha;
    }//Bind

    /// <summary>
    /// Used after loading. The stored vertex offsets are kept as they are, and only the joint
    /// objects are looked up by their saved ids through parentScene.FindJoint.
    /// </summary>
    public override void Rebind(Joint newJoint, Scene parentScene)
    {
        BindJoint = newJoint;

        for (int i = 0; i < 1; ++i )
        {
            AnimNode node = null;

            // The base Scene's FindJoint is empty, so with it node stays null and the vertex joint
            // becomes null; a derived scene has to supply the lookup.
            parentScene.FindJoint(vertOffset[i].loadedJointId, ref node);

            vertOffset[i].joint = (Joint)node;
        }//for i

        // This subtracts the joint's tint and alpha from the current values, the same step Bind
        // takes, so each call subtracts them again.
        tint = tint - bindJoint.drawInfo.tint;
        alpha = alpha - bindJoint.drawInfo.alpha;
    }//Rebind

    /// <summary>
    /// Two-joint binding. With both joints, each vertex attaches to whichever joint is nearer its
    /// last drawn position. With only the first joint it falls back to single-joint Bind, and with
    /// a null first joint nothing changes.
    /// </summary>
    public override void Bind(Joint newJoint, Joint newJointTwo)
    {
        //Must have both joints be non ull
        if (newJoint != null && newJointTwo != null)
        {
            //Make sure joint one is a parent
            if (newJointTwo.StartChild == newJoint)
            {
                // If the first joint is the second's StartChild, the pair is swapped so that
                // bindJoint is the parent; the Pos getter anchors to that joint and BindTwoAngle
                // measures from it.
                Joint temp = newJoint;
                newJoint = newJointTwo;
                newJointTwo = temp;
            }//if inverted

            //Pass to OneJoint
            BindJoint = newJoint;
            BindJointTwo = newJointTwo;

            //Make our vertex position relative to the joint
            for (int i = 0; i < 1; ++i)
            {
                // The starting value is in squared units, so a joint more than about 3162 units
                // from the vertex is never chosen. If neither joint is close enough, the vertex
                // keeps its previous joint.
                float closeDist = 9999999;
                // bindTestVertPos holds the vertex as placed by the last SetVerts, so the choice
                // reflects the most recent drawing. On a tie the first joint wins, because the
                // test uses strictly less-than.
                CloseJointVertTest(bindTestVertPos[i], bindJoint, ref closeDist, ref vertOffset[i].joint);
                CloseJointVertTest(bindTestVertPos[i], bindJointTwo, ref closeDist, ref vertOffset[i].joint);

                Joint j = vertOffset[i].joint;
                vertOffset[i].pos = pos - j.drawInfo.pos;
                // From the first joint's angle, which SetVerts turns the vertex by on either joint.
                vertOffset[i].angle = vertOffset[i].angle - bindJoint.drawInfo.angle;
                vertOffset[i].scale = vertOffset[i].scale - j.drawInfo.scale;
                vertOffset[i].tint = vertOffset[i].tint - j.drawInfo.tint;
                vertOffset[i].alpha = vertOffset[i].alpha - j.drawInfo.alpha;
            }//for

            pos = Vector2.Zero;
            tint = tint - bindJoint.drawInfo.tint;
            alpha = alpha - bindJoint.drawInfo.alpha;
        }//if
        else if (newJoint != null)
        {
            // Only the first joint is given, so this is handled as a one-joint bind and
            // bindJointTwo keeps its earlier value.
            Bind(newJoint);
        }//else if
    }//Bind

    /// <summary>
    /// Like the one-joint Rebind, but both joints come from the caller. Each vertex joint is still
    /// looked up by its saved id, so it can be either joint.
    /// </summary>
    public override void Rebind(Joint newJoint, Joint newJointTwo, Scene parentScene)
    {
        BindJoint = newJoint;
        BindJointTwo = newJointTwo;

        //Just reacquire the joint
        for (int i = 0; i < 1; ++i)
        {
            AnimNode node = null;

            parentScene.FindJoint( vertOffset[i].loadedJointId, ref node );

            vertOffset[i].joint = (Joint)node;
        }//for i

        tint = tint - bindJoint.drawInfo.tint;
        alpha = alpha - bindJoint.drawInfo.alpha;
    }//Rebind

    /// <summary>
    /// Copies from a source quad so that the new quad binds to the same joints the source uses.
    /// </summary>
    public override void DuplicateBind(AnimNode source, Joint oldJoint, Joint oldJointTwo)
    {
        //Assume we got bound alreacy
        QuadTwoJoint sourceQuad = (QuadTwoJoint)source;
        DuplicateBindInternal(source, sourceQuad.BindJoint, sourceQuad.BindJointTwo );
    }//DuplicateBind

    /// <summary>
    /// For copying a whole skeleton: each old joint's copyJustMade points at its new copy, so the
    /// duplicate binds to the copied joints. oldJoint must not be null. A null oldJointTwo leaves
    /// this quad's second joint unchanged.
    /// </summary>
    public override void DuplicateBindWithinTree(AnimNode source, Joint oldJoint, Joint oldJointTwo)
    {
        Joint useNewJointTwo = null;
        if (oldJointTwo != null)
            useNewJointTwo = oldJointTwo.copyJustMade;
        DuplicateBindInternal(source, oldJoint.copyJustMade, useNewJointTwo);
    }//DuplicateBindWithinTree

    /// <summary>
    /// The source's offsets, pos, tint and alpha are already relative to its joints, so they are
    /// copied without conversion.
    /// </summary>
    private void DuplicateBindInternal(AnimNode source, Joint useJointOne, Joint useJointTwo)
    {
        //Assume we got bound alreacy
        QuadTwoJoint sourceQuad = (QuadTwoJoint)source;
        bindJoint = useJointOne;
        if (useJointTwo != null)
            bindJointTwo = useJointTwo;

        // The vertex joint is not copied from the source. This quad's current vertex joint is
        // compared with the source's two joints, and a match is replaced by the corresponding new
        // joint.
        for (int i = 0; i < 1; i++)
        {
            vertOffset[i].pos = sourceQuad.vertOffset[i].pos;
            vertOffset[i].angle = sourceQuad.vertOffset[i].angle;
            vertOffset[i].scale = sourceQuad.vertOffset[i].scale;
            vertOffset[i].tint = sourceQuad.vertOffset[i].tint;
            vertOffset[i].alpha = sourceQuad.vertOffset[i].alpha;

            //See if we need to replace the joint from the source
            if (vertOffset[i].joint == source.BindJoint)
                vertOffset[i].joint = useJointOne;
            else if (vertOffset[i].joint == source.BindJointTwo)
                vertOffset[i].joint = useJointTwo;
        }//for i

        pos = sourceQuad.pos;
        tint = sourceQuad.tint;
        alpha = sourceQuad.alpha;
    }//DuplicateBindInternal

    public override void Unbind()
    {
        // An unbound quad is left unchanged.
        if (bindJoint != null)
        {
            //Preserve our current position
            bool foundVert = false;
            for (int i = 0; i < 1; ++i)
            {
                if (foundVert == false && vertOffset[i].joint != null)
                {
                    // Turns the relative offset back into a world position before the joint links
                    // are dropped, from whichever of the two joints the vertex follows.
                    pos = vertOffset[i].pos + vertOffset[i].joint.drawInfo.pos;
                    foundVert = true;
                }//if

                Joint emptyJoint = null;
                vertOffset[i].Set( emptyJoint );
                vertOffset[i].scale = Vector2.One;
            }//for i

            // This reverses Bind's tint and alpha subtraction, using the first joint as Bind did.
            tint = tint + bindJoint.drawInfo.tint;
            alpha = alpha + bindJoint.drawInfo.alpha;
            // The joints are cleared last because the lines above still read bindJoint.
            BindJoint = null;
            BindJointTwo = null;
        }//if
    }//Unbind

    public override void DebugDraw(DebugDraw ddraw)
    {
        if (DrawOn == true)
        {
            if (BindJoint == null)
            {
                // Half the source rectangle size times the node scale; a 64 by 32 rectangle at
                // scale 2 gives (64, 32). Integer division drops the half pixel on odd sizes.
                Vector2 plus = scale * new Vector2(this.sourceRect.Width / 2, this.sourceRect.Height / 2);
                // The box is placed at an offset of (+half width, -half height), turned by the
                // node angle, from the vertex drawn last frame. Dividing by the zoom undoes the
                // zoom SetVerts applied to preCamDrawVertPos.
                ddraw.DrawRect(preCamDrawVertPos[0] / Editor.camInfo.Zoom + MathHelp.RotateVector(new Vector2(plus.X, -plus.Y), angle),
                    plus.X, plus.Y,
                    angle,
                    AnimNode.colorUnbound);
            }//if

            if (Selected == true)
            {
                DebugDrawSelected(ddraw);
            }//if

            if (BindJoint != null)
            {
                DebugDrawConnect(ddraw, BindJoint, AnimNode.bindNodeColor);
            }//if
            if (BindJointTwo != null)
            {
                DebugDrawConnect(ddraw, BindJointTwo, AnimNode.bindNodeColor);
            }//if
        }//if drawOn
    }//DebugDraw

    public override void DebugDrawSelected(DebugDraw ddraw)
    {
        if (DrawOn == true)
        {
            Vector2 plus = scale * new Vector2(this.sourceRect.Width / 2, this.sourceRect.Height / 2);
            ddraw.DrawRect(preCamDrawVertPos[0] / Editor.camInfo.Zoom + MathHelp.RotateVector(new Vector2(plus.X, -plus.Y), angle),
                plus.X, plus.Y,
                angle,
                AnimNode.colorSelected);

            DebugDrawAxes(ddraw);
        }//if DrawOn
    }//DebugDrawSelected

    /// <summary>
    /// Builds the single sprite vertex in two passes through the same joint chain. The first pass
    /// sets spritePos, spriteScale and spriteAngle, and the second sets setVertsUse and
    /// bindTestVertPos. Then the camera offset and zoom are applied, and the vertex with its packed
    /// colour is written at vertexIndex.
    /// </summary>
    public override void SetVerts(Vector2 ofsPos, float zoom)
    {
        // Reading Pos refreshes the cached drawPos field used by DrawPos. This local has the same
        // name and hides that field inside the method.
        Vector2 drawPos = Pos;

        //Project us back by how far our sclae is (so we draw consistently no matter how far we are scaled in the world)
        ofsPos = AnimNode.DepthMod(ofsPos, staticDepth, staticDepthY);

        Joint useJoint = vertOffset[0].joint;

        // The order of steps is: scale, rotate by the node's own angle, add the offset, scale by
        // the joint, rotate by the joint, then move to the joint's position.
        spritePos = new Vector2( scale.X * vertPos[0].X, scale.Y * vertPos[0].Y );    //Apply our scale
        spritePos = MathHelp.RotateVector(spritePos, angle);    //Apply our rot
        if (useJoint != null)
        {
            // The same scale as the offset below: the joint's plus the difference kept at bind time.
            spriteScale = (useJoint.drawInfo.scale + vertOffset[0].scale) * scale * zoom;

            //Offset position by vertex offset
            Vector2 transVertOfs = new Vector2(vertOffset[0].pos.X + pos.X, vertOffset[0].pos.Y + pos.Y);
            spritePos += transVertOfs;

            // Bind stored scale as a difference, so it is added back here; a joint scale of 1.5
            // with a stored -0.5 multiplies by 1.0.
            spritePos = new Vector2((useJoint.drawInfo.scale.X + vertOffset[0].scale.X) * spritePos.X,
                                    (useJoint.drawInfo.scale.Y + vertOffset[0].scale.Y) * spritePos.Y);           //Apply scales

            //Extra rot
            float useAngle = 0;
            // A vertex on the second joint still turns by the first joint's angle, matching Bind,
            // which took the angle offset from the first joint.
            if (useJoint == bindJointTwo)
                useAngle = bindJoint.drawInfo.angle;
            else
                useAngle = useJoint.drawInfo.angle;
            spriteAngle = useAngle;
            // When exactly one scale axis is negative, the rotation direction is reversed. A zero
            // scale component matches neither this test nor the one below.
            if ((spriteScale.X < 0 && spriteScale.Y > 0) ||
                (spriteScale.X > 0 && spriteScale.Y < 0))
                spritePos = MathHelp.RotateVector(spritePos, -useAngle - vertOffset[0].angle);
            else
                spritePos = MathHelp.RotateVector(spritePos, useAngle + vertOffset[0].angle);
            spritePos += new Vector2(useJoint.drawInfo.pos.X, useJoint.drawInfo.pos.Y);     //Apply pos
            spriteAngle += angle + vertOffset[0].angle;
            // The angle is negated when both axes have the same sign, as the unbound branch does
            // with -angle. The Y axis is flipped into screen space at the end of this method.
            if ((spriteScale.X > 0 && spriteScale.Y > 0) ||
                (spriteScale.X < 0 && spriteScale.Y < 0))
                spriteAngle = -spriteAngle;
        }
        else
        {
            Vector2 transVertPos = new Vector2( pos.X, pos.Y );
            Vector2.Add(ref spritePos, ref transVertPos, out spritePos);
            spriteScale = scale * zoom;
            spriteAngle = -angle;
        }

        //Remember where we'll be at to test beneath the mouse
        bindTestVertPos[0] = new Vector2( spritePos.X, spritePos.Y );

        for (int i = 0; i < 1; i++)
        {
            //Figure out which "joint" our vertex uses
            //See which joint we're bound to
            useJoint = vertOffset[i].joint;
            // negate flips the joint rotation once for each negative axis in the first joint's
            // scale: one mirrored axis reverses it and two cancel out. A joint with a VerletChain
            // is never flipped.
            float negate = 1;

            if (bindJoint != null)
            {
                if (bindJoint.VerletChain == null)
                {
                    if (bindJoint.drawInfo.scale.X < 0)
                    {
                        negate *= -1;
                    }//if
                    if (bindJoint.drawInfo.scale.Y < 0)
                    {
                        negate *= -1;
                    }//if
                }//if vchain
            }//if bindJoint

            setVertsUse[i] = new Vector3(scale.X * vertPos[i].X, scale.Y * vertPos[i].Y, 0);   //Apply our scale
            setVertsUse[i] = RotateVerts(setVertsUse[i], (float)Math.Cos(angle), (float)Math.Sin(angle));   //Apply our rot

            if (useJoint != null)
            {
                //Offset position by vertex offset
                Vector3 transVertOfs = new Vector3(vertOffset[i].pos.X + pos.X, vertOffset[i].pos.Y + pos.Y, 0);
                Vector3.Add(ref setVertsUse[i], ref transVertOfs, out setVertsUse[i]);
                setVertsUse[i] = new Vector3((useJoint.drawInfo.scale.X + vertOffset[i].scale.X) * setVertsUse[i].X,
                                             (useJoint.drawInfo.scale.Y + vertOffset[i].scale.Y) * setVertsUse[i].Y, 0); //Apply scales

                //Extra rot
                float useAngle = 0;
                if (useJoint == bindJointTwo)
                    useAngle = bindJoint.drawInfo.angle;
                else
                    useAngle = useJoint.drawInfo.angle;
                // Unlike the sprite pass, the reversal here depends on the sign of the first
                // joint's scale, not on the final sprite scale.
                setVertsUse[i] = RotateVerts(setVertsUse[i], (float)Math.Cos(negate * (useAngle + vertOffset[i].angle)),
                    (float)Math.Sin(negate * (useAngle + vertOffset[i].angle)));
                setVertsUse[i] += new Vector3(useJoint.drawInfo.pos.X, useJoint.drawInfo.pos.Y, 0);     //Apply pos
            }//if
            else
            {
                Vector3 transVertPos = new Vector3(pos.X, pos.Y, 0);
                Vector3.Add(ref setVertsUse[i], ref transVertPos, out setVertsUse[i]);
            }//else

            //Remember where we'll be at to test beneath the mouse
            bindTestVertPos[i] = new Vector2(setVertsUse[i].X, setVertsUse[i].Y);
        }//for i

        //DO CAMERA
        for (int i = 0; i < 1; i++)
        {
            // preCamDrawVertPos keeps the zoomed position before the camera offset; DebugDraw
            // divides it by the zoom again.
            preCamDrawVertPos[i].X = setVertsUse[i].X * zoom;
            preCamDrawVertPos[i].Y = setVertsUse[i].Y * zoom;
            setVertsUse[i].X += ofsPos.X;
            setVertsUse[i].Y += ofsPos.Y;
            setVertsUse[i] = ScaleVerts(setVertsUse[i], ofsPos, zoom);

            drawVertPos[i].X = setVertsUse[i].X;
            drawVertPos[i].Y = setVertsUse[i].Y;
        }//for i
        // The camera offset is added before the zoom. The result is then centred on the screen
        // with Y flipped, so a zoomed (100, 50) on a 1280 by 720 target lands at (740, 310).
        spritePos.X += ofsPos.X;
        spritePos.Y += ofsPos.Y;

        spritePos *= zoom;

        //NOW
        spritePos = new Vector2(.5f * graphicsSize.X + spritePos.X,
                                .5f * graphicsSize.Y - spritePos.Y);

        Vector3 fixColor = Tint;
        float fixAlpha = Alpha;
        // Each colour channel and alpha is clamped to 0..saturationMult before packing, so a
        // negative value left by relative tint arithmetic shows as zero.
        fixColor.X = MathHelper.Clamp(fixColor.X, 0, saturationMult);
        fixColor.Y = MathHelper.Clamp(fixColor.Y, 0, saturationMult);
        fixColor.Z = MathHelper.Clamp(fixColor.Z, 0, saturationMult);
        fixAlpha = MathHelper.Clamp(fixAlpha, 0, saturationMult);

        // 63.75 maps 4.0 to 255, so a channel at 1.0 packs as 63. A value above 4.0 would exceed
        // 255 and spill into the next byte.
        uint red = (uint)(fixColor.X * 63.75f);
        uint green = (uint)(fixColor.Y * 63.75f);
        uint blue = (uint)(fixColor.Z * 63.75f);
        uint alpha = (uint)(fixAlpha * 63.75f);

        // Packed from the high byte down as alpha, blue, green, red, which is the byte order of
        // XNA's Color.PackedValue.
        uint colorPack = alpha << 24 | blue << 16 | green << 8 | red;
        // Writes one vertex at the shared vertexIndex and then advances it, so whatever is written
        // next lands after this node.
        quadVertices[vertexIndex].Position = setVertsUse[0];
        quadVertices[vertexIndex].TextureCoordinate = new Vector2(uvMin.X, uvMin.Y);
        quadVertices[vertexIndex].Color.PackedValue = colorPack;
        vertexIndex++;
    }//SetVerts

    public override void Save(FileStream fs, float version)
    {
        base.Save(fs, version);
        // The second joint's id is written after the base data, and Load reads it back in the same
        // place, so the two orders must stay matched.
        Joint.SaveId(fs, bindJointTwo, version);
    }//Save

    public override void Load(ByteArray sr, float version, ContentManager contentMan)
    {
        base.Load(sr, version, contentMan);
        // Only the id is stored here; Load does not set bindJointTwo.
        LoadedBindJointTwoId = ReadInt(sr);
    }//Load
}//QuadTwoJoint
