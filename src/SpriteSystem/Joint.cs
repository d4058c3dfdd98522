/*
 * Holds a joint's local transform (pos, angle, scale, tint, alpha) and, separately, a drawInfo
 * with the world-space values that drawing, hit testing and DrawPos read. Each update,
 * PosUpdateAnim or PosUpdateRefPose copies the parent's info into a scratch JointSpaceInfo picked
 * by jointStaticIndex. It builds a base from refPoseJoint plus channel animation data and combines
 * the two through AddInfoNew, then copies the result into drawInfo. An attached verlet chain takes
 * over position and angle, and setting Parent re-expresses Pos in the new parent's world frame.
 * The rest draws editor debug shapes and saves or loads the local values as one text line per
 * field.
 */
using System;
using System.IO;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Content;
using Microsoft.Xna.Framework.Graphics;
using EHelp;

using SpriteSystem;

namespace SpriteSystem
{
    public class Joint : AnimNode
    {
        /// <summary>
        /// When false, PosUpdateAnim still computes a result but does not copy it into drawInfo;
        /// Load sets it back to true.
        /// </summary>
        public bool useAnimData = true;

        /// <summary>
        /// Base pose that both update paths start from; Copy and CopyFromDrawInfo share this
        /// reference rather than cloning it.
        /// </summary>
        public Joint refPoseJoint;

        /// <summary>
        /// Saved and loaded by SaveAnim and LoadAnim, which throw if it is still null.
        /// </summary>
        protected AnimChannelList channelList;

        protected AnimChannelList layeredChannelList;

        protected AnimChannelList prevChannelList;

        public AnimChannelNode scratchNode;

        // Used in verlet
        protected int verletPointIndex = -1;
        /// <summary>
        /// While non-null, PosUpdateRefPose leaves drawInfo alone, and UpdateInfoFromAnim replaces
        /// the animated position and angle with this joint's own. verletPointIndex stays -1 until
        /// SetVerletChain sets both together.
        /// </summary>
        protected VerletNode verletChain = null;
        protected bool isJointStart = false;

        /// <summary>
        /// Set to SINGLE by the constructor and written as an int on the first line of Save.
        /// </summary>
        public AnimNode.NodeType nodeType;

        protected Scene drawNode;

        /// <summary>
        /// World-space result of the last update; local values in pos, angle and the other fields
        /// stay relative to the parent.
        /// </summary>
        public JointSpaceInfo drawInfo;

        #region Accessors

        public AnimChannelList ChannelList
        {
            get { return channelList; }
            set { channelList = value; }
        }


        public AnimChannelList LayeredChannelList
        {
            get { return layeredChannelList; }
            set { layeredChannelList = value; }
        }

        public AnimChannelList PrevChannelList
        {
            get { return prevChannelList; }
            set { prevChannelList = value; }
        }

        public Scene DrawNode { get { return drawNode; } set { drawNode = value; } }


        /// <summary>
        /// Copies local values only, not drawInfo. The cast throws InvalidCastException when node
        /// is not a Joint. The source records this joint in copyJustMade, and this joint sets
        /// justCopiedTo, so the pair can be found afterwards.
        /// </summary>
        public override void Copy(AnimNode node)
        {
            Joint nJoint = (Joint)node;

            this.pos = nJoint.pos;
            this.angle = nJoint.angle;
            this.scale = nJoint.scale;
            this.tint = nJoint.tint;
            this.alpha = nJoint.alpha;

            this.refPoseJoint = nJoint.refPoseJoint;

            nJoint.copyJustMade = this;

            justCopiedTo = true;
        }

        /// <summary>
        /// Same as Copy but takes the source's world-space drawInfo, so the copied values are
        /// absolute rather than relative to the source's parent.
        /// </summary>
        public void CopyFromDrawInfo(AnimNode node)
        {
            Joint nJoint = (Joint)node;

            this.pos = nJoint.drawInfo.pos;
            this.angle = nJoint.drawInfo.angle;
            this.scale = nJoint.drawInfo.scale;
            this.tint = nJoint.drawInfo.tint;
            this.alpha = nJoint.drawInfo.alpha;
            this.refPoseJoint = nJoint.refPoseJoint;

            nJoint.copyJustMade = this;

            justCopiedTo = true;
        }

        /// <summary>
        /// Sets the neutral values for AddInfo: position, angle, tint and alpha are added there and
        /// scale is multiplied. After ZeroOut, AddInfo(x) leaves this joint equal to x. For
        /// example, Pos (0,0) rotated and scaled stays (0,0), and adding x.pos gives x.pos.
        /// </summary>
        public void ZeroOut()
        {
            pos = Vector2.Zero;
            angle = 0;
            scale = Vector2.One;
            tint = Vector3.Zero;
            alpha = 0;
        }

        /// <summary>
        /// Relative to the anim node out do the relative joint space
        /// </summary>
        public void SubInfo(JointSpaceInfo jInfo)
        {
            // Steps: translate, then divide by scale, then rotate by the negated angle. For
            // example, with jInfo pos (10,0), angle 0 and scale (2,2), a Pos of (14,6) becomes
            // (2,3). AddInfo undoes the position steps in reverse order.
            Vector2 translationDiff = Pos - jInfo.pos;

            // The check compares the whole vector, so only (0,0) skips the division. A single zero
            // component still divides, and the Scale division below has no guard at all.
            if (jInfo.scale != Vector2.Zero)
            {
                translationDiff = translationDiff / jInfo.scale;
            }
            this.Pos = MathHelp.RotateVector(translationDiff, -jInfo.angle);
            this.Angle -= jInfo.angle;
            this.Scale = this.Scale / jInfo.scale;
            this.Tint = this.Tint - jInfo.tint;
            this.Alpha = this.Alpha - jInfo.alpha;
        }

        /// <summary>
        /// Relative to absoulte space
        /// </summary>
        public void AddInfo(JointSpaceInfo jInfo)
        {
            // Rotate, then scale, then translate, which undoes SubInfo. With jInfo pos (10,0),
            // angle 0 and scale (2,2), a Pos of (2,3) becomes (4,6) and then (14,6), the same
            // numbers as SubInfo's example in reverse.
            Vector2 translationDiff = MathHelp.RotateVector(Pos, jInfo.angle);
            translationDiff *= jInfo.scale;
            Pos = translationDiff + jInfo.pos;

            this.Angle = this.Angle + jInfo.angle;
            this.Scale = this.Scale * jInfo.scale;
            this.Tint = this.Tint + jInfo.tint;
            this.Alpha = this.Alpha + jInfo.alpha;
        }

        /// <summary>
        /// Offsets are added component by component, and scale is multiplied as in AddInfo. There is
        /// no rotation or scaling of the position.
        /// </summary>
        public void AddInfoNoTransform(JointSpaceInfo jInfo)
        {
            this.Pos = this.Pos + jInfo.pos;
            this.Angle = this.Angle + jInfo.angle;
            this.Scale = this.Scale * jInfo.scale;
            this.Tint = this.Tint + jInfo.tint;
            this.Alpha = this.Alpha + jInfo.alpha;
        }

        /// <summary>
        /// Overwrites the local values with the world values from the last update; the Parent
        /// setter relies on this before re-parenting.
        /// </summary>
        public override void SetToWorldSpace()
        {
            pos = drawInfo.pos;
            angle = drawInfo.angle;
            scale = drawInfo.scale;
            tint = drawInfo.tint;
            alpha = drawInfo.alpha;
        }

        /// <summary>
        /// A null newInfo leaves every value unchanged.
        /// </summary>
        public void SetFromInfo(JointSpaceInfo newInfo)
        {
            if( newInfo != null )
            {
                 this.pos = newInfo.pos;
                 this.angle = newInfo.angle;
                 this.scale = newInfo.scale;
                 this.tint = newInfo.tint;
                 this.alpha = newInfo.alpha;
            }
        }

        public override AnimNode Parent
        {
            get
            {
                return parent;
            }
            set
            {
                // Assigning the current parent again does nothing, so the conversion below never
                // runs twice on the same parent.
                if (this.parent != value)
                {
                    // Leaving a Joint parent first turns the local values back into world values,
                    // so the conversion below starts from absolute numbers. When the old parent is
                    // null or not a Joint, Pos is kept as it is.
                    if (parent != null && parent is Joint)
                    {
                        SetToWorldSpace(); // if we're parenting we want to know how to come back to world space later
                    }

                    parent = value;

                    if (this.parent is Joint)
                    {
                        Joint pJoint = (Joint)parent;              
 
                        // The inverse of AddInfoNew, which rotates and then scales: divide by
                        // the scale first, then rotate back.
                        Vector2 translationDiff = this.Pos - pJoint.drawInfo.pos;
                        if (pJoint.drawInfo.scale != Vector2.Zero)
                        {
                            translationDiff = translationDiff / pJoint.drawInfo.scale;
                        }
                        this.Pos = MathHelp.RotateVector(translationDiff, -pJoint.drawInfo.angle);

                        // Angle, tint and alpha are reset, not subtracted as in SubInfo, and scale
                        // is left as it was. With parent drawInfo pos (10,0), angle 0 and scale
                        // (2,2), a child Pos of (14,6) becomes (2,3).
                        this.Angle = 0;

                        this.Tint = Vector3.Zero;
                        this.Alpha = 0;
                    }
                }
            }
        }
        // Verlet
        public VerletNode VerletChain
        {
            get { return verletChain; }
            set { verletChain = value; }
        }

        public int VerletPointIndex
        {
            get { return verletPointIndex; }
            set { verletPointIndex = value; }
        }

        /// <summary>
        /// Needs a chain set through SetVerletChain; verletChain is null and the index is -1 before
        /// that.
        /// </summary>
        public Vector2 GetVerletPoint()
        {
            return verletChain.GetPointPos(verletPointIndex);
        }

        public void SetVerletChain(VerletNode vChain, int pointIndex)
        {
            verletChain = vChain;
            verletPointIndex = pointIndex;
        }

        /// <summary>
        /// This property, VerletAngleMax and VerletAngleSign each forward to the chain at this
        /// joint's point index, so each needs a non-null chain.
        /// </summary>
        public float VerletAngleMin
        {
            get
            {
               
                return verletChain.GetAngleLimitMin(verletPointIndex);
            }
            set
            {
                verletChain.SetAngleLimitMin(verletPointIndex, value);
            }
        }

        public float VerletAngleMax
        {
            get
            {
                return verletChain.GetAngleLimitMax(verletPointIndex);
            }
            set
            {
                verletChain.SetAngleLimitMax(verletPointIndex, value);
            }
        }

        public float VerletAngleSign
        {
            get
            {
                return verletChain.GetAngleLimitSign(verletPointIndex);
            }
            set
            {
                verletChain.SetAngleLimitSign(verletPointIndex, value);
            }
        }

        public bool IsJointStart
        {
            get { return isJointStart; }
            set { isJointStart = value; }
        }

        #region Final checks before drawing

        /// <summary>
        /// Writes world position straight into drawInfo. The next PosUpdateAnim overwrites it
        /// unless useAnimData is false; PosUpdateRefPose overwrites it unless a verlet chain is
        /// set.
        /// </summary>
        public void ExplicitSetDrawPos(Vector2 newPos)
        {
            drawInfo.pos = newPos;
        }

        /// <summary>
        /// Verlet/Rest Size Valued.
        /// </summary>
        public Vector2 PosFromColl
        {
            get { return DrawPos; }
            // The getter returns the world position. The setter moves the verlet point when the
            // chain has no EndJointAnchor; with no chain or an anchored chain it sets the local
            // Pos, which differs from world space under a Joint parent.
            set
            {
                if (verletChain != null && verletChain.EndJointAnchor == null)
                {
                    verletChain.SetPointPos(value, verletPointIndex);
                }
                else
                {
                    base.Pos = value;
                }
            }
        }

        /// <summary>
        /// Verlet/Ani Size Valued.
        /// </summary>
        public override Vector2 DrawPos
        {
            get
            {
                
                    return drawInfo.pos;
                
            }
            set
            {
                drawInfo.pos = value;
            }
        }

        public override float Angle {
            get
            {
                return angle;
            }
            set
            {
                angle = value;
            }
        }

        /// <summary>
        /// World scale from the last update, read only, unlike the local Scale below.
        /// </summary>
        public Vector2 DrawScale
        {
            get
            {
                return drawInfo.scale;
            }
        }

        public override Vector2 Scale
        {
            get
            {
                return scale;
            }
            set
            {
                scale = value;
            }
        }
        public override Vector3 Tint {
            get
            {
                return tint;
            }
            set
            {
                tint = value;
            }
        }

        /// <summary>
        /// Red, Green and Blue write one component of the tint field in place, leaving the other
        /// two unchanged.
        /// </summary>
        public float Red
        {
            get { return tint.X; }
            set { tint.X = value; }
        }

        public float Green
        {
            get { return tint.Y; }
            set { tint.Y = value; }
        }

        public float Blue
        {
            get { return tint.Z; }
            set { tint.Z = value; }
        }

        

        public override float Alpha {
            get
            {
                return alpha;
            }
            set
            {
                alpha = value;
            }
        }


        #endregion

        #endregion

        #region Drawing.
        /// <summary>
        /// Equal to scale.X * (renderScaleMod + debugRad). With scale.X 1, renderScaleMod 1 and
        /// debugRad 6, the radius is 7.
        /// </summary>
        public float DebugRenderScaleX(JointSpaceInfo jInfo)
        {
            return (Joint.renderScaleMod * jInfo.scale.X) + (jInfo.scale.X * debugRad);
        }

        public float DebugRenderScaleY(JointSpaceInfo jInfo)
        {
            return (Joint.renderScaleMod * jInfo.scale.Y) + (jInfo.scale.Y * debugRad);
        }
        #endregion Drawing

        // Helps track the object during load, then we can use after.
        public static int nodeIdNum = 0;
        /// <summary>
        /// Feeds both the debug drawing radius and the mouse hit radius in MouseTouching.
        /// </summary>
        public static float debugRad = 6f;
        protected static float renderScaleMod = 1f;

        /// <summary>
        /// Tint defaults to (1,1,1) and alpha to 1, while ZeroOut sets both to zero.
        /// </summary>
        private Vector3 tint = Vector3.One;
        protected float alpha = 1;

        /// <summary>
        /// Set on the source joint by both copy methods to point at the joint that received the
        /// copy.
        /// </summary>
        public Joint copyJustMade = null;

        /// <summary>
        /// Set on the destination by both copy methods; this class never sets it back to false.
        /// </summary>
        public bool justCopiedTo = false;

        /// <summary>
        /// Each joint takes the next value of the static counter as its id, starting at 0; Load
        /// later replaces it with the saved id. drawInfo is built without startPos, so DrawPos does
        /// not equal startPos until an update copies into it.
        /// </summary>
        public Joint(Scene newDrawNode, Vector2 startPos, string nodeName) 
            : base(nodeName)
        {
            drawNode = newDrawNode;
            Pos = startPos;
            id = Joint.nodeIdNum;
            Joint.nodeIdNum++;

            drawInfo = new JointSpaceInfo((Joint)null);
            nodeType = AnimNode.NodeType.SINGLE;
        }
        /// <summary>
        /// Walks the node tree, the pose tree and the channel list in lockstep, depth first,
        /// children before the next sibling, and stops at the first selected node without searching
        /// its children. poseNode and checkList must follow the same shape, or a null child is
        /// dereferenced. Pass retNode as null; sibling steps run only while it stays null.
        /// </summary>
        public static void RecursiveFindSelectedJointAndChannel(AnimNode node,
            ref AnimNode retNode, AnimNode poseNode, ref AnimNode retPoseNode,
            AnimChannelList checkList, ref AnimChannelList retList )
        {
            if (node != null)
            {
                if (node.Selected)
                {
                    retNode = node;
                    retPoseNode = poseNode;
                    retList = checkList;
                }
                else
                {

                    if (node.StartChild != null)
                    {
                        RecursiveFindSelectedJointAndChannel(node.StartChild, ref retNode, poseNode.StartChild, ref retPoseNode, checkList.StartChild, ref retList);
                    }
                    if (retNode == null && node.Next != null)
                    {
                        RecursiveFindSelectedJointAndChannel(node.Next, ref retNode, poseNode.Next, ref retPoseNode, checkList.Next, ref retList);
                    }
                }
            }
        }

        /// <summary>
        /// Goes into the heirarchy and updates the draw information 
        /// based off of the joint space of the parent.
        /// </summary>
            public void UpdateInfoFromAnimRefPose(JointSpaceInfo nInfo, float frameNum, int jointStaticIndex)
        {
            // The scratch JointSpaceInfo objects come from jointStatics at the given index and are
            // reused. Calls that share an index overwrite the same objects, and nInfo must not be
            // the same object as the base.
            JointStatics statics = JointSpaceInfo.jointStatics[jointStaticIndex];

            statics.updateInfoFromAnimRefPose_baseInfo.Set(refPoseJoint);

            // Adds animation at frameNum only, with layered frame 0 and no blend. Unlike
            // UpdateInfoFromAnim, this joint's own local values are not added before AddInfoNew.
            statics.updateInfoFromAnimRefPose_baseInfo.AddAnimDataNoTransform(this, frameNum, 0f, null, jointStaticIndex);

            nInfo.AddInfoNew(this, statics.updateInfoFromAnimRefPose_baseInfo);
        }

        


        /// <summary>
        /// This is for verlet. If you're not using verlet, it sets the drawInfo to be the same as the position.
        /// </summary>
        public void PosUpdateRefPose(JointSpaceInfo addInfo, float frameNum, int jointStaticIndex)
        {
            // Verlet and anim are mutually exclusive
            if(verletChain == null)
            {
                // addInfo is copied into a scratch object so the caller's info is not changed;
                // only the combined result is written to drawInfo.
                JointStatics jointStatics = JointSpaceInfo.jointStatics[jointStaticIndex];

                jointStatics.posUpdateRefPose_nInfo.Set(addInfo);

                UpdateInfoFromAnimRefPose(jointStatics.posUpdateRefPose_nInfo, frameNum, jointStaticIndex);

                this.drawInfo.Set(jointStatics.posUpdateRefPose_nInfo);
            }
        }


        public void UpdateInfoFromAnim(JointSpaceInfo nInfo, float frameNum, float layeredFrameNum,
            AnimBlend animBlend, int jointStaticIndex)
        {
            // The base is built as refPoseJoint plus blended animation data plus this joint's
            // local values, before it is combined with the parent info nInfo.
            JointStatics jointStatics = JointSpaceInfo.jointStatics[jointStaticIndex];

            jointStatics.updateInfoFromAnim_baseInfo.Set(refPoseJoint);

            jointStatics.updateInfoFromAnim_baseInfo.AddAnimDataNoTransform(this, frameNum, layeredFrameNum, animBlend, jointStaticIndex);

            jointStatics.updateInfoFromAnim_baseInfo.AddJointNoTransform(this);

            // Verlet Check
            if (VerletChain != null)
            {
                    // The chain's UpdateDrawInfo runs before this joint's Pos and Angle are read.
                    // Those two replace the animated values in the base, while scale, tint and
                    // alpha keep their animated values.
                    VerletChain.UpdateDrawInfo(this);
                    jointStatics.updateInfoFromAnim_baseInfo.pos = Pos; // Just set the position here.
                jointStatics.updateInfoFromAnim_baseInfo.angle = Angle; // Just set the angle here.
            }

            nInfo.AddInfoNew(this, jointStatics.updateInfoFromAnim_baseInfo);
        }

        /// <summary>
        /// This is for verlet. If you're not using verlet, it sets the drawInfo to be the same as the position.
        /// </summary>
        public void PosUpdateAnim(JointSpaceInfo addInfo, float frameNum, float layeredFrameNum, AnimBlend animBlend, int jointStaticIndex)
        {
            // Unlike PosUpdateRefPose, this runs with or without a verlet chain, and it skips only
            // the final copy when useAnimData is false. In that case drawInfo keeps its previous
            // or explicitly set values.
            JointStatics jointStatics = JointSpaceInfo.jointStatics[jointStaticIndex];

            jointStatics.posUpdateAnim_nInfo.Set(addInfo);

            UpdateInfoFromAnim(jointStatics.posUpdateAnim_nInfo,
                frameNum, layeredFrameNum, animBlend, jointStaticIndex);

            if (useAnimData)
            {
                drawInfo.Set(jointStatics.posUpdateAnim_nInfo);
            }
        }

        // Customized to avoid transforms

        public override void DebugDrawConnect(DebugDraw ddraw, Joint connectNode, Vector3 drawColor)
        {
            // Draws two lines from points on either side of this joint's world position to the
            // connected joint, forming a wedge. The offset has length DebugRenderScaleX and is
            // turned by the direction angle plus a quarter turn; the second line uses the offset
            // turned by a further half turn, on the opposite side.
            Vector2 scaleFactor = new Vector2(DebugRenderScaleX(drawInfo), 0);

            Vector2 dirVec = connectNode.drawInfo.pos - drawInfo.pos;
            float angle = (float)(Math.Atan2(dirVec.Y, dirVec.X) + (Math.PI / 2));

            scaleFactor = MathHelp.RotateVector(scaleFactor, angle);

            ddraw.DrawLine((scaleFactor + drawInfo.pos), connectNode.drawInfo.pos, drawColor);


            Vector2 scaleFactorInverse = MathHelp.RotateVector(scaleFactor, MathHelper.Pi);
            ddraw.DrawLine((scaleFactorInverse + drawInfo.pos), connectNode.drawInfo.pos, drawColor);
       
        }

        /// <summary>
        /// drawSelected switches the circle to the joint's world tint and enables the connection
        /// highlight, the selection rectangle and the axis lines.
        /// </summary>
        public void DebugDraw(DebugDraw ddraw, Vector3 useColor, bool drawSelected, bool drawConnection)
        {
            if (drawOn)
            {

                if (drawSelected)
                {
                    ddraw.DrawCircle(drawInfo.pos, DebugRenderScaleX(drawInfo), drawInfo.tint);
                }
                else
                {
                    ddraw.DrawCircle(drawInfo.pos, DebugRenderScaleX(drawInfo), useColor);
                }



                // The parent's ParentSelected is read as last set, so a highlight reaches the
                // whole chain in one pass only when parents are drawn before children. The parent
                // draws the connecting lines toward this joint.
                if (drawConnection && parent is Joint)
                {
                    this.ParentSelected = false;

                    Joint jParent = (Joint)parent;

                    if (jParent.Selected || jParent.ParentSelected)
                        this.ParentSelected = true;

                    Vector3 color;
                    if (drawSelected)
                    {
                        color = this.ParentSelected ? AnimNode.colorParentSelected : useColor;
                    }
                    else
                    {
                        color = useColor;

                    }

                    jParent.DebugDrawConnect(ddraw, this, color);
                }

                // Selected takes precedence over PossibleSelection when both are set.
                if (Selected && drawSelected)
                {
                    DebugDrawSelected(ddraw, drawInfo, AnimNode.colorSelected);
                }
                else if (PossibleSelection && drawSelected)
                {
                    DebugDrawSelected(ddraw, drawInfo, AnimNode.colorPossibleSelection);
                }

                // Draws the local X axis along the world angle with length DebugRenderScaleX in
                // Vector3.UnitX. The Y axis at a quarter turn further has length DebugRenderScaleY
                // and uses Vector3.UnitY.
                if (drawSelected)
                {
                    float makeUnit = 1f;

                    Vector2 drawLine = new Vector2(DebugRenderScaleX(drawInfo) *
                        (float)Math.Cos(makeUnit * drawInfo.angle) + drawInfo.pos.X, DebugRenderScaleX(drawInfo) *
                        (float)Math.Sin(makeUnit * drawInfo.angle) + drawInfo.pos.Y);

                    ddraw.DrawLine(drawInfo.pos,
                        drawLine, Vector3.UnitX);

                    drawLine = new Vector2(DebugRenderScaleY(drawInfo) *
                        (float)Math.Cos((makeUnit * drawInfo.angle) + (Math.PI / 2)) + drawInfo.pos.X, DebugRenderScaleY(drawInfo) *
                        (float)Math.Sin((makeUnit * drawInfo.angle) + (Math.PI / 2)) + drawInfo.pos.Y);

                    ddraw.DrawLine(drawInfo.pos,
                        drawLine, Vector3.UnitY);
                }
            }
        }

        /// <summary>
        /// Same structure as DebugDraw but with a white circle and useColor for every connection;
        /// ParentSelected is still updated though it does not change the color.
        /// </summary>
        public void DebugDrawGame(DebugDraw ddraw, Vector3 useColor, bool drawSelected, bool drawConnection)
        {
            if (drawOn)
            {
                ddraw.DrawCircle(drawInfo.pos, DebugRenderScaleX(drawInfo), Vector3.One);

                if (drawConnection && parent is Joint)
                {
                    this.ParentSelected = false;

                    Joint jParent = (Joint)parent;

                    if (jParent.Selected || jParent.ParentSelected)
                        this.ParentSelected = true;

                    Vector3 color = useColor;

                    jParent.DebugDrawConnect(ddraw, this, color);
                }
            }
        }

        public void DebugDrawSelected(DebugDraw ddraw, JointSpaceInfo jInfo, Vector3 color)
        {
            ddraw.DrawRect(jInfo.pos, DebugRenderScaleX(jInfo), DebugRenderScaleY(jInfo), jInfo.angle, color);
        }

        #region Tool Functions (Editor)
        

        /// <summary>
        /// The hit radius shrinks with zoom, for example (6 + 4) / 2 = 5 for debugRad 6, a mouse
        /// half-width of 4 and zoom 2. The mouse position comes from Editor.MouseScreenPos rather
        /// than gameMouse.
        /// </summary>
        public override bool MouseTouching(GameMouse gameMouse, CamInfo camInfo)
        {
            if (drawOn)
            {
                Vector2 radVec = (drawInfo.pos - Editor.MouseScreenPos());
                float distMouse = radVec.Length();

                if (distMouse < (Joint.debugRad + gameMouse.halfSize.X) / camInfo.Zoom)
                    return true;

            }

            return false;
        }
        #endregion
        #region Save/Load

        /// <summary>
        /// Writes -1 for a null joint, otherwise the joint's id, one line either way.
        /// </summary>
        public static void SaveId(FileStream fs, Joint saveJoint, float version)
        {
            if (saveJoint == null)
            {
                int nullId = -1;
                AnimNode.AddTextLine(fs, nullId.ToString());
            }
            else
            {
                AnimNode.AddTextLine(fs, saveJoint.id.ToString());
            }
        }

        /// <summary>
        /// Writes local values, not drawInfo, one per line: type, id, name, draw flag, expander
        /// flag, angle, position, scale, then red, green, blue and alpha. An absent expander is
        /// saved as false.
        /// </summary>
        public override void Save(FileStream fs, float version)
        {
            int intType = (int)this.nodeType;
            AnimNode.AddTextLine(fs, intType.ToString());

            AnimNode.AddTextLine(fs, this.id.ToString());
            AnimNode.AddTextLine(fs, this.nodeBox.Text);
            AnimNode.AddTextLine(fs, this.DrawOn.ToString());

            bool expanderOn = false;


            if (nodeBox.Expander != null)
            {
                expanderOn = nodeBox.Expander.ON;
            }

            AnimNode.AddTextLine(fs, expanderOn.ToString());
            AnimNode.AddTextLine(fs, this.Angle.ToString());
            AnimNode.AddTextLine(fs, this.Pos.X.ToString());
            AnimNode.AddTextLine(fs, this.Pos.Y.ToString());
            AnimNode.AddTextLine(fs, this.Scale.X.ToString());
            AnimNode.AddTextLine(fs, this.Scale.Y.ToString());

            

            AnimNode.AddTextLine(fs, this.Red.ToString());
            AnimNode.AddTextLine(fs, this.Green.ToString());
            AnimNode.AddTextLine(fs, this.Blue.ToString());
            AnimNode.AddTextLine(fs, this.Alpha.ToString());
            
        }

        /// <summary>
        /// Reads the same order as Save, starting after the type value.
        /// </summary>
        public override void Load(ByteArray sr, float version, ContentManager contentMan)
        {
            this.id = AnimNode.ReadInt(sr);

            this.useAnimData = true;

            if (LowGame.allowTBoxes)
            {
                nodeBox.Text = AnimNode.ReadString(sr);
            }
            else
            {
                // The name is read and discarded when text boxes are off, so the fields after it
                // stay aligned.
                int bytesRead = 0;
                AnimNode.ReadBytes(sr, ref bytesRead);
            }
            this.DrawOn = AnimNode.ReadBool(sr);

            // Always read, even when it is not applied, for the same alignment reason.
            bool expanderOn = AnimNode.ReadBool(sr);

            if (LowGame.allowTBoxes)
            {
                if (nodeBox.Expander != null)
                {
                    nodeBox.Expander.ON = expanderOn;
                }
            }
            this.angle = AnimNode.ReadFloat(sr);
            this.Pos = AnimNode.ReadVector2(sr);

            this.Scale = AnimNode.ReadVector2(sr);

            this.Red = AnimNode.ReadFloat(sr);
            this.Green = AnimNode.ReadFloat(sr);
            this.Blue = AnimNode.ReadFloat(sr);
            this.Alpha = AnimNode.ReadFloat(sr);
        }

        /// <summary>
        /// Delegates to the channel list; SaveAnim and LoadAnim both need channelList set first.
        /// </summary>
        public void SaveAnim(FileStream fs, float version)
        {
            channelList.Save(fs, version);
        }

        public void LoadAnim(ByteArray sr, float version, ContentManager contentMan)
        {
            channelList.Load(sr, version, contentMan);
        }

        #endregion
    }
}
