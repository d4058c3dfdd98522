/*
 * Holds one collision shape (rectangle, circle or line), tagged with a hit-flag bitmask and a
 * material, and answers line, rectangle and circle overlap queries against it. Position, angle and
 * scale are stored as local values; once a bind joint is set, the Angle and Scale getters combine
 * them with the joint's draw info and their setters stop writing. The shape sizes (HalfSize,
 * Radius, EndPos) are the stored half size multiplied by that effective scale. GatherExtents and
 * the three collision methods each branch on the style and hand these derived values to CollHelp,
 * and a hit records this node in the CollHit. Save writes the fields as text lines, and Load reads
 * them back in the same order, keeping the bind joint only as a number in loadedBindJointId.
 */
using System;
using System.IO;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;
using Microsoft.Xna.Framework.Content;

using EHelp;

namespace Low
{
    public class CollNode : AnimNode
    {
        /// <summary>
        /// Saved and loaded as its int value, so reordering members changes what stored files mean.
        /// GAMEOBJ has no branch in GatherExtents or the collision methods, so for it those gather
        /// nothing and return false.
        /// </summary>
        public enum Style
        {
            RECTANGLE,
            CIRCLE,
            LINE,
            GAMEOBJ,
        }

        /// <summary>
        /// Saved and loaded as its int value, so the member order is part of the file format.
        /// </summary>
        public enum HitMaterialEnum
        {
            DIRT,
            PLANT,
            FLESH,
            WATER,
            METAL,
            LAVA,
            STICKY,
            SPIKES,
            NO_MATERIAL,
        }

        /// <summary>
        /// Shared id counter: each constructor takes the current value and then increments it.
        /// GameCopy and Load overwrite the id afterwards. TextNode keeps its own counter, so ids
        /// can repeat across the two types.
        /// </summary>
        public static int nodeIdNum = 0;

        public static float debugRad = 10.0f;
        public static Vector3 defaultCollNodeColor = new Vector3(1.0f, 1.0f, 0);
        /// <summary>
        /// Vector3 is a value type, so this starts as a copy of the default and later changes to
        /// either do not affect the other.
        /// </summary>
        public static Vector3 collNodeColor = CollNode.defaultCollNodeColor;

        protected static float collBindDrawSize = 3.0f;

        /// <summary>
        /// Bitwise OR of HitFlagsEnum values, tested against masks such as those below.
        /// </summary>
        protected int hitFlags = 0;

        public int HitFlags { get { return this.hitFlags; } set { this.hitFlags = value; } }

        protected CollNode.Style style = CollNode.Style.RECTANGLE;

        public CollNode.Style CollStyle { get { return this.style; } set { this.style = value; } }

        protected CollNode.HitMaterialEnum hitMaterial = CollNode.HitMaterialEnum.DIRT;

        public CollNode.HitMaterialEnum HitMaterial { get { return this.hitMaterial; } set { this.hitMaterial = value; } }

        public AnimNode.NodeType nodeType;

        protected CollRectFrameInfo rectFrameInfo = new CollRectFrameInfo();

        public CollRectFrameInfo RectFrameInfo { get { return this.rectFrameInfo; } }

        /// <summary>
        /// Unscaled half extents. HalfSize multiplies them by the effective Scale, so scale (2,
        /// 0.5) gives (100, 25).
        /// </summary>
        protected Vector2 halfSize = new Vector2(50.0f, 50.0f);

        public static int ALL_HERO = (int)(CollNode.HitFlagsEnum.HERO);
        /// <summary>
        /// The masks OR single bits together. For example, ALL_ENV is 64 | 128 | 256 = 448, and
        /// ALL_ENEMY is 8 | 32 | 8192 = 8232.
        /// </summary>
        public static int ALL_ENV = (int)(CollNode.HitFlagsEnum.ENV | CollNode.HitFlagsEnum.JUMP_THROUGH | CollNode.HitFlagsEnum.ENV_AMBIENT);
        public static int CAM_TEST_FLAGS = (int)(CollNode.HitFlagsEnum.ENV);

        public static int ALL_ENEMY = (int)(CollNode.HitFlagsEnum.ENEMY | CollNode.HitFlagsEnum.ENEMY_SPECIAL | CollNode.HitFlagsEnum.BULLET_OBJECT);
        public static int ALL_BULLET = (int)(CollNode.HitFlagsEnum.BULLET_OBJECT);
        public static int ALL_HIT_FLAGS = 268435455;

        public static int HERO_JET_ENGINE_TEST_FLAGS = (int)(CollNode.HitFlagsEnum.ENV | CollNode.HitFlagsEnum.JUMP_THROUGH | CollNode.HitFlagsEnum.ENEMY_GETHIT);

        /// <summary>
        /// Each member is a distinct single bit from 0 to 15, so members combine with | and are
        /// tested with &amp;.
        /// </summary>
        public enum HitFlagsEnum : int
        {
            HERO = 1 << 0,
            CAM_ENV = 1 << 1,
            PICKUP = 1 << 2,
            ENEMY = 1 << 3,
            ENEMY_GETHIT = 1 << 4,
            ENEMY_SPECIAL = 1 << 5,
            ENV = 1 << 6,
            JUMP_THROUGH = 1 << 7,
            ENV_AMBIENT = 1 << 8,
            BLOCK_BULLET = 1 << 9,
            BLOCK_ENEMY_BULLET = 1 << 10,
            BOUNCE_BULLET = 1 << 11,
            VOLUME = 1 << 12,
            BULLET_OBJECT = 1 << 13,
            ENV_SPECIAL = 1 << 14,
            BLOCK_ENEMY = 1 << 15,
        };


        /// <summary>
        /// The Pos and Scale setters run before any bind joint is set, so they write the local
        /// fields directly.
        /// </summary>
        public CollNode(Vector2 startPos, string nodeName) : base(nodeName) 
        {
            this.Pos = startPos;
            this.Scale = new Vector2(1.0f, 1.0f);

            this.id = nodeIdNum;
            nodeIdNum++;
        }

        /// <summary>
        /// Copies only the local transform, flags, style and material. The id, the bind joint ids
        /// and rectFrameInfo stay as they were.
        /// </summary>
        public override void Copy(AnimNode node)
        {
            CollNode realNode = (CollNode)node;

            this.pos = realNode.pos;
            this.angle = realNode.angle;
            this.scale = realNode.scale;
            this.hitFlags = realNode.hitFlags;
            this.style = realNode.style;
            this.hitMaterial = realNode.hitMaterial;
        }

        /// <summary>
        /// Copies the same set of fields as Copy.
        /// </summary>
        public void ChunkCopy(AnimNode node)
        {
            CollNode realNode = (CollNode)node;

            this.pos = realNode.pos;
            this.angle = realNode.angle;
            this.scale = realNode.scale;
            this.hitFlags = realNode.hitFlags;
            this.hitMaterial = realNode.hitMaterial;
            this.style = realNode.style;
        }

        /// <summary>
        /// Unlike Copy, this also takes over the source's id and bind joint ids, so the copy shares
        /// the source's identity rather than a new counter value. Scale goes through its setter,
        /// which does nothing if this node is already bound.
        /// </summary>
        public void GameCopy(AnimNode node)
        {
            CollNode realNode = (CollNode)node;

            this.Pos = realNode.pos;
            this.angle = realNode.angle;
            this.Scale = realNode.scale;
            this.hitFlags = realNode.hitFlags;
            this.hitMaterial = realNode.hitMaterial;
            this.style = realNode.style;
            // Rectangles get a fresh rectFrameInfo; it is passed to the rectangle tests.
            if (style == CollNode.Style.RECTANGLE)
            {
                rectFrameInfo = new CollRectFrameInfo();
            }

            this.id = realNode.id;
            this.LoadedBindJointId = realNode.LoadedBindJointId;
            this.LoadedBindJointTwoId = realNode.LoadedBindJointTwoId;
        }

        public void AddToPos(Vector2 addVec)
        {
            this.pos += addVec;
        }

        /// <summary>
        /// Sets the local position so that the node lands at newPos in world space, whatever the
        /// binding.
        /// </summary>
        public void IgnoreBindSetPos(Vector2 newPos)
        {
            if (this.bindJoint != null)
            {
                // Undoes the joint transform in reverse order: subtract the joint position, divide
                // by its scale, then rotate by the negative joint angle. For example, a joint at
                // (10,0) with scale (2,2) and angle 0 turns newPos (30,10) into (20,10)/2 =
                // (10,5).
                Vector2 newRelPos = (newPos - this.bindJoint.drawInfo.pos) / this.bindJoint.drawInfo.scale;
                this.pos = MathHelp.RotateVector(newRelPos, -this.bindJoint.drawInfo.angle);
            }
            else
            {
                this.pos = newPos;
            }
        }

        public void AddToAngle(float addAngle)
        {
            this.angle += addAngle;
        }

        /// <summary>
        /// Writes the local angle even while bound, whereas the Angle setter ignores writes in that
        /// case.
        /// </summary>
        public void IgnoreBindSetAngle(float newAngle)
        {
            this.angle = newAngle;
        }

        public override float Angle
        {
            get
            {
                // When bound, returns the local angle plus the joint angle, so 0.5 plus 1.0 gives
                // 1.5.
                if (this.bindJoint != null)
                {
                    return this.angle + this.bindJoint.drawInfo.angle;
                }
                else
                {
                    return this.angle;
                }
            }
            // While a bind joint is set, the assignment is silently dropped.
            set
            {
                if (this.bindJoint == null)
                {
                    this.angle = value;
                }
            }
        }

        public void AddToScale(Vector2 addVec)
        {
            this.scale += addVec;
        }

        /// <summary>
        /// When bound, the local scale is multiplied component-wise by the joint scale, so (1,2)
        /// times (3,3) gives (3,6). The setter, like Angle's, ignores writes while bound.
        /// </summary>
        public override Vector2 Scale
        {
            get
            {
                if (this.bindJoint != null)
                {
                    return this.scale * this.bindJoint.drawInfo.scale;
                }
                else
                {
                    return this.scale;
                }
            }
            set
            {
                if (this.bindJoint == null)
                {
                    this.scale = value;
                }
            }
        }


        public override Vector2 HalfSize { get { return new Vector2(this.Scale.X * halfSize.X, this.Scale.Y * halfSize.Y); } }

        /// <summary>
        /// Uses only the X axis. Math.Abs keeps the radius positive when the X scale is negative.
        /// </summary>
        public float Radius 
        { 
            get 
            {
                return Math.Abs(this.Scale.X * halfSize.X);
            } 
        }

        /// <summary>
        /// The far end of a line-style node: HalfSize rotated by the effective Angle, added to
        /// DrawPos.
        /// </summary>
        public Vector2 EndPos { get { Vector2 offsetVec = MathHelp.RotateVector(HalfSize, Angle); return DrawPos + offsetVec; } }


        public override float HalfSizeX {get {return this.Scale.X * halfSize.X; }}

        public override float HalfSizeY {get {return this.Scale.Y * halfSize.Y; }}


        public override void DebugDrawConnect(DebugDraw ddraw, Joint connectNode, Vector3 drawColor)
        {
            Vector2 connectDir = this.DrawPos - connectNode.drawInfo.pos;
            float len = connectDir.Length();
            float selfSize = this.HalfSize.Length();
            // The marker stops short of the node by half the length of its HalfSize. With the node
            // 100 units from the joint and HalfSize (30,40), length 50, the marker sits 75 units
            // out along the direction.
            float rad = len - 0.5f * selfSize;
            // If the node sits exactly on the joint, the direction has zero length and is left
            // zero (normalising it would give NaN), so both are drawn on the joint.
            if (len > 0)
            {
                connectDir.Normalize();
            }
            connectDir = rad * connectDir;

            ddraw.DrawLine(connectDir + connectNode.drawInfo.pos, connectNode.drawInfo.pos, drawColor);
            ddraw.DrawRect(connectDir + connectNode.drawInfo.pos, CollNode.collBindDrawSize, CollNode.collBindDrawSize, 0.0f, drawColor);
        }

        public void AddChild(CollNode newChild)
        {

        }

        /// <summary>
        /// Adds this shape's bounds to extents according to the style. Only the rectangle case uses
        /// threadIndex, and a GAMEOBJ node adds nothing.
        /// </summary>
        public void GatherExtents(CollExtents extents, int threadIndex)
        {
            if (style == CollNode.Style.RECTANGLE)
            {
                CollHelp.GatherRectExtents(Pos, HalfSize, Angle, extents, threadIndex);
            }
            else if (style == CollNode.Style.CIRCLE)
            {
                CollHelp.GatherCircleExtents(Pos, Radius, extents);
            }
            else if (style == CollNode.Style.LINE)
            {
                CollHelp.GatherLineExtents(Pos, EndPos, extents);
            }
        }


        /// <summary>
        /// Writes one text line per field in a fixed order, which Load must mirror. The angle,
        /// position and scale written are the raw local values, not the joint-combined ones.
        /// </summary>
        public override void Save(FileStream fs, float version)
        {
            // The node type comes first. Load starts at the id and does not read the type.
            AddTextLine(fs, ((int)nodeType).ToString());

            AddTextLine(fs, this.id.ToString());
            AddTextLine(fs, this.nodeBox.Text);
            AddTextLine(fs, this.DrawOn.ToString());

            bool expanderOn = false;
            if (this.nodeBox.Expander != null)
            {
                expanderOn = this.nodeBox.Expander.ON;
            }
            AddTextLine(fs, expanderOn.ToString());


            LowObj.AddTextLineFloat(fs, this.angle.ToString());
            LowObj.AddTextLineFloat(fs, this.pos.X.ToString());
            LowObj.AddTextLineFloat(fs, this.pos.Y.ToString());
            LowObj.AddTextLineFloat(fs, this.scale.X.ToString());
            LowObj.AddTextLineFloat(fs, this.scale.Y.ToString());

            AddTextLine(fs, hitFlags.ToString());

            AddTextLine(fs, ((int)CollStyle).ToString());

            AddTextLine(fs, ((int)HitMaterial).ToString());


            // -1 is written when there is no bind joint; otherwise the joint's id is written.
            if (this.bindJoint == null)
            {
                AddTextLine(fs, (-1).ToString());
            }
            else
            {
                AddTextLine(fs, this.bindJoint.id.ToString());
            }
        }

        /// <summary>
        /// Reads the fields in the order Save writes them, from the id onward. The bind joint id is
        /// only stored in loadedBindJointId, not resolved to a joint here.
        /// </summary>
        public override void Load(ByteArray sr, float version, ContentManager contentMan)
        {
            this.id = ReadInt(sr);


            // Without text boxes, the label string is still consumed as bytes so that the
            // following fields are read from the right place.
            if (LowGame.allowTBoxes)
            {
                nodeBox.Text = ReadString(sr);
            }
            else
            {
                int notNeeded = 0;
                ReadBytes(sr, ref notNeeded);
            }
            DrawOn = ReadBool(sr);
            // The expander flag is always read to keep the stream in step, even when it is not
            // applied.
            bool expanderOn = ReadBool(sr);

            if (LowGame.allowTBoxes)
            {
                if (this.nodeBox.Expander != null)
                {
                    this.nodeBox.Expander.ON = expanderOn;
                }
            }

            this.angle = ReadFloat(sr);

            this.Pos = ReadVector2(sr);
            this.Scale = ReadVector2(sr);
            this.hitFlags = ReadInt(sr);
            this.CollStyle = (CollNode.Style)ReadInt(sr);
            if (CollStyle == CollNode.Style.RECTANGLE)
            {
                rectFrameInfo = new CollRectFrameInfo();
            }

            this.HitMaterial = (CollNode.HitMaterialEnum)ReadInt(sr);
            loadedBindJointId = ReadInt(sr);
        }

        /// <summary>
        /// Tests the segment from startPos to endPos against this shape and fills collHit; fullInfo
        /// is passed through unchanged to CollHelp.
        /// </summary>
        public bool LineColl(Vector2 startPos, Vector2 endPos, bool fullInfo, CollHit collHit)
        {
            bool hit = false;

            // If collHit already holds a hit with t equal to 0, no test is run: false is returned
            // and collHit is left as it was. The other two query methods have no such check.
            if (collHit.hit == true && collHit.t == 0.0f)
            {
                return false;
            }

            if (this.style == CollNode.Style.RECTANGLE)
            {
                hit = CollHelp.LineRectHit(startPos, endPos, this.Pos, this.HalfSize, this.Angle, rectFrameInfo, fullInfo, collHit);
            }
            else if (this.style == CollNode.Style.CIRCLE)
            {
                hit = CollHelp.LineCircleHit(startPos, endPos, this.Pos, this.Radius, fullInfo, collHit);
            }
            else if (this.style == CollNode.Style.LINE)
            {
                hit = CollHelp.LineLineHit(startPos, endPos, this.Pos, this.EndPos, fullInfo, collHit);
            }

            // The node is recorded only on a hit, so a miss leaves any earlier collNode in
            // collHit.
            if (hit == true)
            {
                collHit.collNode = this;
            }
            return hit;
        }

        /// <summary>
        /// Tests a rotated query rectangle against this shape. Only the rectangle-against-rectangle
        /// case passes rectFrameInfo.
        /// </summary>
        public bool RectColl(Vector2 rectPos, Vector2 rectHalfsize, float rectAngle, bool fullInfo, CollHit collHit, int threadIndex)
        {
            bool hit = false;
            if (this.style == CollNode.Style.RECTANGLE)
            {
                hit = CollHelp.RectRectHit(rectPos, rectHalfsize, rectAngle, this.Pos, this.HalfSize, this.Angle, rectFrameInfo, fullInfo, collHit, threadIndex);
            }
            else if (this.style == CollNode.Style.CIRCLE)
            {
                hit = CollHelp.RectCircleHit(rectPos, rectHalfsize, rectAngle, this.Pos, this.Radius, fullInfo, collHit, threadIndex);
            }
            else if (this.style == CollNode.Style.LINE)
            {
                // For a line-style node, its own segment from Pos to EndPos is tested against the
                // query rectangle, the reverse of the roles in LineColl.
                hit = CollHelp.LineRectHit(this.Pos, this.EndPos, rectPos, rectHalfsize, rectAngle, fullInfo, collHit, threadIndex);
            }

            if (hit == true)
            {
                collHit.collNode = this;
            }
            return hit;
        }

        


        /// <summary>
        /// Tests a query circle at startPos with radius circRad against this shape, and records
        /// this node in collHit on a hit.
        /// </summary>
        public bool CircleColl(Vector2 startPos, float circRad, bool fullInfo, CollHit collHit)
        {
            bool hit = false;

            if (this.style == CollNode.Style.RECTANGLE)
            {
                // Here this node's rectangle and rectFrameInfo come first and the query circle
                // second, the reverse of the order RectColl uses.
                hit = CollHelp.RectCircleHit(this.Pos, this.HalfSize, this.Angle, rectFrameInfo, startPos, circRad, fullInfo, collHit);
            }
            else if (this.style == CollNode.Style.CIRCLE)
            {
                hit = CollHelp.CircleCircleHit(startPos, circRad, this.Pos, this.Radius, fullInfo, collHit);
            }
            else if (this.style == CollNode.Style.LINE)
            {
                hit = CollHelp.LineCircleHit(this.Pos, this.EndPos, startPos, circRad, fullInfo, collHit);
            }

            if (hit == true)
            {
                collHit.collNode = this;
            }
            return hit;
        }

        
    }
}
