/*
 * Holds one text label whose position, angle, scale, tint and alpha are local values that, once a
 * bind joint is set, the getters combine with the joint's draw info and the setters stop writing.
 * Setting MainText measures the string in the font at fontIndex to derive halfSize, and changing
 * FontIndex reassigns MainText so the size follows the new font. DrawOn also requires both bind
 * joints, where present, to be visible. Save writes the fields as text lines and Load reads them
 * back in the same order. Draw converts the position to screen space and draws the string centred,
 * rotated and zoomed.
 */
using System;
using System.IO;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;
using Microsoft.Xna.Framework.Content;

using EHelp;
using Microsoft.Xna.Framework.Audio;

namespace Low
{
    public class TextNode : AnimNode
    {
        /// <summary>
        /// Shared id counter, separate from CollNode's: each constructor takes the current value
        /// and then increments it.
        /// </summary>
        public static int nodeIdNum = 0;

        public static float debugRad = 10.0f;
        public static Vector3 defaultTextNodeColor = new Vector3(1.0f, 1.0f, 0);
        public static Vector3 textNodeColor = TextNode.defaultTextNodeColor;


        public AnimNode.NodeType nodeType;

        protected int fontIndex = 0;

        /// <summary>
        /// When the index actually changes, reassigns mainText through MainText so that halfSize is
        /// measured again with the new font. Setting the same index does nothing.
        /// </summary>
        public int FontIndex
        {
            get { return fontIndex; }
            set
            {
                if (fontIndex != value)
                {
                    fontIndex = value;
                    MainText = mainText;
                }
            }
        }



        /// <summary>
        /// Half the measured text width, kept from the last measurement.
        /// </summary>
        protected float pixelWidth;


        protected string mainText;

        /// <summary>
        /// If the font at fontIndex is null, the text is stored but halfSize keeps its previous
        /// value.
        /// </summary>
        public string MainText
        {
            get { return mainText; }
            set
            {
                mainText = value;
                if (LowGame.fonts[fontIndex] != null)
                {
                    pixelWidth = 0.5f * LowGame.fonts[fontIndex].MeasureString(mainText);
                    // Half width plus widthBuffer, and half the line height plus heightBuffer.
                    // Text 120 wide in a font with line height 20 gives (60, 10) while the buffers
                    // are 0.
                    this.halfSize = new Vector2(pixelWidth + widthBuffer, 0.5f * LowGame.fonts[fontIndex].LineHeight + heightBuffer);
                }
            }
        }

        /// <summary>
        /// Padding added to the measured half size; both are 0 here.
        /// </summary>
        protected static float heightBuffer = 0.0f;
        protected static float widthBuffer = 0.0f;
        protected static string defaultStr = "Temp String";


        protected Vector2 halfSize = new Vector2(50.0f, 50.0f);


        /// <summary>
        /// Local tint. When bound, the joint's tint is added to it rather than multiplied.
        /// </summary>
        protected Vector3 tint = Vector3.One;


        protected float alpha = 1.0f;


        protected Blend blendMode = Blend.InverseSourceAlpha;


        /// <summary>
        /// MainText is assigned last, so the default string is measured with font 0.
        /// </summary>
        public TextNode(Vector2 startPos, string nodeName) : base(nodeName) 
        {
            this.Pos = startPos;
            this.Scale = new Vector2(1.0f, 1.0f);

            this.id = nodeIdNum;
            nodeIdNum++;

            MainText = TextNode.defaultStr;
        }

        /// <summary>
        /// Copies only the local transform. Text, font, colour, id and bindings are left unchanged.
        /// </summary>
        public override void Copy(AnimNode node)
        {
            TextNode realNode = (TextNode)node;

            this.pos = realNode.pos;
            this.angle = realNode.angle;
            this.scale = realNode.scale;
        }

        /// <summary>
        /// Fuller copy used for game instances: transform, id, bind joint ids, text, font, tint,
        /// alpha and blend mode.
        /// </summary>
        public void GameCopy(AnimNode node)
        {
            TextNode realNode = (TextNode)node;

            // Pos and Scale go through their setters; the Scale setter does nothing if this node
            // is already bound.
            this.Pos = realNode.pos;
            this.angle = realNode.angle;
            this.Scale = realNode.scale;

            this.id = realNode.id;
            this.LoadedBindJointId = realNode.LoadedBindJointId;
            this.LoadedBindJointTwoId = realNode.LoadedBindJointTwoId;

            // The text is measured as it is set, and again by FontIndex if the font changes.
            this.MainText = realNode.MainText;
            FontIndex = realNode.FontIndex;
            // The combined values, as Load reads them, since Rebind takes the joint's back out.
            this.tint = realNode.Tint;
            this.alpha = realNode.Alpha;
            this.blendMode = realNode.blendMode;
        }

        public void AddToPos(Vector2 addVec)
        {
            this.pos += addVec;
        }

        /// <summary>
        /// Moves the node to newPos in world space by undoing the joint's translate, scale and
        /// rotate, in the same way as CollNode.IgnoreBindSetPos.
        /// </summary>
        public void IgnoreBindSetPos(Vector2 newPos)
        {
            if (this.bindJoint != null)
            {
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
        /// Writes the local angle even while bound; the Angle setter would ignore the write.
        /// </summary>
        public void IgnoreBindSetAngle(float newAngle)
        {
            this.angle = newAngle;
        }

        /// <summary>
        /// When bound, adds the joint's angle to the local one; assignments are dropped while
        /// bound.
        /// </summary>
        public override float Angle
        {
            get
            {
                if (this.bindJoint != null)
                {
                    return this.angle + this.bindJoint.drawInfo.angle;
                }
                else
                {
                    return this.angle;
                }
            }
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
        /// When bound, multiplies the local scale component-wise by the joint scale; assignments
        /// are dropped while bound.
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
        /// Uses only the X scale, made positive with Math.Abs.
        /// </summary>
        public float Radius 
        { 
            get 
            {
                return Math.Abs(this.Scale.X * halfSize.X);
            } 
        }

        public Vector2 EndPos { get { Vector2 offsetVec = MathHelp.RotateVector(HalfSize, Angle); return DrawPos + offsetVec; } }

        public override float HalfSizeX {get {return this.Scale.X * halfSize.X; }}

        public override float HalfSizeY {get {return this.Scale.Y * halfSize.Y; }}

        /// <summary>
        /// When bound, adds the joint tint, so a local (1,1,1) with a joint tint of (0,-0.5,0)
        /// gives (1,0.5,1). Assignments are dropped while bound.
        /// </summary>
        public override Vector3 Tint
        { 
            get 
            {
                if (this.bindJoint != null)
                {
                    return tint + this.bindJoint.drawInfo.tint;
                }
                else
                {
                    return tint;
                }
            } 
            set 
            {
                if (this.bindJoint == null)
                {
                    tint = value;
                }
            }
        }

        /// <summary>
        /// Like the other AddTo methods, this writes the raw local value whether or not the node is
        /// bound.
        /// </summary>
        public void AddToRed(float addFloat)
        {
            tint.X += addFloat;
        }

        /// <summary>
        /// The Red, Green and Blue properties each add the matching joint tint component when
        /// bound, and ignore assignments while bound.
        /// </summary>
        public virtual float Red
        {
            get
            {
                if (this.bindJoint != null)
                {
                    return tint.X + this.bindJoint.drawInfo.tint.X;
                }
                else
                {
                    return tint.X;
                }
            }
            set
            {
                if (this.bindJoint == null)
                {
                    this.tint.X = value;
                }
            }
        }

        public void AddToGreen(float addFloat)
        {
            tint.Y += addFloat;
        }

        public virtual float Green
        {
            get
            {
                if (this.bindJoint != null)
                {
                    return tint.Y + this.bindJoint.drawInfo.tint.Y;
                }
                else
                {
                    return tint.Y;
                }
            }
            set
            {
                if (this.bindJoint == null)
                {
                    this.tint.Y = value;
                }
            }
        }

        public void AddToBlue(float addFloat)
        {
            tint.Z += addFloat;
        }

        public virtual float Blue
        {
            get
            {
                if (this.bindJoint != null)
                {
                    return tint.Z + this.bindJoint.drawInfo.tint.Z;
                }
                else
                {
                    return tint.Z;
                }
            }
            set
            {
                if (this.bindJoint == null)
                {
                    this.tint.Z = value;
                }
            }
        }

        public void AddToAlpha(float addFloat)
        {
            this.alpha += addFloat;
        }

        /// <summary>
        /// When bound, adds the joint alpha to the local alpha; assignments are dropped while
        /// bound.
        /// </summary>
        public override float Alpha 
        { 
            get 
            {
                if (this.bindJoint != null)
                {
                    return alpha + this.bindJoint.drawInfo.alpha;
                }
                else
                {
                    return alpha;
                }
            } 
            set 
            {
                if (this.bindJoint == null)
                {
                    alpha = value;
                }
            }
        }

        /// <summary>
        /// Stored as is and unaffected by binding; Save writes it as an int.
        /// </summary>
        public Blend BlendMode
        {
            get
            {
                return blendMode;
            }
            set
            {
                this.blendMode = value;
            }
        }


        public override bool DrawOn
        {
            get
            {
                // The node is visible only if its own flag is on and each bind joint that is set
                // is visible too. The setter changes only the node's own flag.
                return (drawOn && (BindJoint == null || BindJoint.DrawOn == true) && (BindJointTwo == null || BindJointTwo.DrawOn == true));
            }
            set
            {
                base.DrawOn = value;
            }
        }

        public void AddChild(TextNode newChild)
        {

        }


        /// <summary>
        /// Field order must match Load. Tint and Alpha are written through the getters, so the
        /// joint-combined values are saved, while the angle, position and scale written are the raw
        /// local ones.
        /// </summary>
        public override void Save(FileStream fs, float version)
        {
            int nodeTypeInt = (int)nodeType;
            AddTextLine(fs, nodeTypeInt.ToString());
            AddTextLine(fs, this.id.ToString());

            // The label text is followed by the visibility flag and the expander state.
            AddTextLine(fs, this.nodeBox.Text);
            AddTextLine(fs, this.drawOn.ToString());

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

            LowObj.AddTextLineFloat(fs, Tint.X.ToString());
            LowObj.AddTextLineFloat(fs, Tint.Y.ToString());
            LowObj.AddTextLineFloat(fs, Tint.Z.ToString());

            LowObj.AddTextLineFloat(fs, Alpha.ToString());

            int blendInt = (int)BlendMode;
            AddTextLine(fs, blendInt.ToString());


            // The label's own string is written after the blend mode, followed by the font index.
            AddTextLine(fs, mainText);

            AddTextLine(fs, FontIndex.ToString());

            // -1 is written when there is no bind joint; otherwise the joint's id is written.
            if (this.bindJoint == null)
            {
                int negOne = -1;
                AddTextLine(fs, negOne.ToString());
            }
            else
            {
                AddTextLine(fs, this.bindJoint.id.ToString());
            }
        }

        /// <summary>
        /// Reads the fields in Save's order, from the id onward; the node type line is not read
        /// here. The bind joint stays a number in loadedBindJointId.
        /// </summary>
        public override void Load(ByteArray sr, float version, ContentManager contentMan)
        {
            this.id = ReadInt(sr);

            // Without text boxes, the label string is still consumed so that the following fields
            // are read from the right place.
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

            // Always read, so that the stream stays in step even when the value is not applied.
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

            // These go through the setters, which drop the values if the node is already bound.
            this.Red = ReadFloat(sr);
            this.Green = ReadFloat(sr);
            this.Blue = ReadFloat(sr);

            this.Alpha = ReadFloat(sr);
            this.BlendMode = (Blend)ReadInt(sr);

            // The text is measured as it is set, and again by FontIndex if the font changes.
            this.MainText = ReadString(sr);

            this.FontIndex = ReadInt(sr);

            loadedBindJointId = ReadInt(sr);
        }

        /// <summary>
        /// Draws the text at its screen position in the combined red, green, blue and alpha.
        /// </summary>
        public override void Draw(GraphicsDeviceManager graphics, CamInfo camInfo)
        {
            Vector2 screenPos = TBox.PosToScreen(graphics, this.Pos, camInfo.Pos, camInfo.Zoom);

            Vector4 colorVec = new Vector4(Red, Green, Blue, Alpha);
            Color color = new Color(colorVec);

            // PreDrawString and PostDrawString bracket every call, whether or not any text is
            // drawn.
            Quad.PreDrawString(graphics);

            // A hidden label, or one bound to a hidden joint, is not drawn.
            if (DrawOn && LowGame.fonts[fontIndex] != null)
            {
                // The angle is negated for screen space. Only Scale.X is used, multiplied by the
                // camera zoom. The origin is half the measured size, so the text rotates and
                // scales about its centre.
                LowGame.fonts[fontIndex].DrawString(mainText, screenPos, color, -Angle, Scale.X * camInfo.Zoom, LowGame.fonts[fontIndex].MeasureStringSizes(mainText) * 0.5f);
            }

            Quad.PostDrawString(graphics);
        }
    }
}
