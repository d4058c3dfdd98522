/*
 * Edits a texture sub-rectangle as two UV corners, uvMin and uvMax, plus an angle, shown over a
 * preview of the texture. A TBox switches the tool on and off. UpdateInput handles one keyboard or
 * middle-button action per call and otherwise hands off to MoveUV, where mouse drags move the
 * corners. ApplyChange copies the corners and angle onto a selected node treated as a Quad. The
 * preview pan and zoom are static, so they are shared by every UVTool and kept across instances.
 */
using System;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Content;
using Microsoft.Xna.Framework.Input;

namespace Low  
{
    public class UVTool
    {
        /// <summary>
        /// Preview scale in pixels: the texture is drawn with half size 212.5 and UV units map to
        /// 425 pixels on screen.
        /// </summary>
        static float uvTextureHalfSize = 425;
        /// <summary>
        /// Converts mouse movement to UV units; 50 pixels of drag at zoom 1 moves a corner by 0.05.
        /// </summary>
        static float uvMouseScale = 1f / 1000;
        static float boxFrameLength = 8;
        static float boxFrameWidth = 2;
        TBox box;
        BEffect uvTexture;
        /// <summary>
        /// Preview pan and zoom; CameraPan and CameraZoom add to them, so zoom changes are
        /// additive, not multiplied.
        /// </summary>
        static Vector2 camOfsPos = Vector2.Zero;
        static float camOfsZoom = 1;

        public LowGame editor;
        public TBox Box
        {
            get
            {
                return box;
            }
        }
        public bool ON
        {
            get
            {
                return box.ON;
            }
            set
            {
                box.ON = value;
            }
        }

        /// <summary>
        /// The corners start as the full texture and may be swapped by flips, so uvMin is not
        /// always the smaller value.
        /// </summary>
        public Vector2 uvMin = Vector2.Zero;
        public Vector2 uvMax = Vector2.One;
        public float uvAngle = 0;

        /// <summary>
        /// Used by LoadTexture to skip rebuilding the preview when the same texture is requested
        /// again.
        /// </summary>
        string lastLoadedTextureName = "";
        public UVTool(LowGame newEditor, Vector2 boxPos, Vector3 newColor, BitmapFont newFont, BEffect newSquare)
        {
            editor = newEditor;
            box = new TBox("UV", boxPos, TBox.buttonColor, newFont, newSquare);
        }

        public void CameraPan(Vector2 newCamMove)
        {
            camOfsPos += newCamMove;
        }

        public void CameraZoom(float newCamZoom)
        {
            camOfsZoom += newCamZoom;
        }

        public void Reset()
        {
            box.ON = false;
        }

        /// <summary>
        /// Builds a new preview effect only when none exists or the name differs. It uses the
        /// editor's graphics and matrices and centres the preview at the origin.
        /// </summary>
        public void LoadTexture(string newTextureName, ContentManager contentMan)
        {
            //if no sub texture is loaded yet or a different one is requested
            if (uvTexture == null || lastLoadedTextureName != newTextureName)
            {
                lastLoadedTextureName = newTextureName;
                uvTexture = new BEffect();
                uvTexture.InitGraphics(editor.graphics, contentMan, newTextureName, editor.worldMatrix,
                    editor.viewMatrix, editor.projectionMatrix);
                uvTexture.HalfSize = new Vector2(0.5f * uvTextureHalfSize, 0.5f * uvTextureHalfSize);
                uvTexture.Pos = new Vector2(0, 0);
            }
        }

        /// <summary>
        /// Only a non-null, selected node is changed. It is cast to Quad, so any other node type
        /// fails the cast. The source rectangle is then rebuilt from the new UVs.
        /// </summary>
        public bool ApplyChange(AnimNode node, GameMouse gameMouse)
        {
            bool objectAffected = false;
            if (node != null)
            {
                if (node.Selected == true)
                {
                    Quad quad = (Quad)node;
                    quad.uvMin = uvMin;
                    quad.uvMax = uvMax;
                    quad.uvAngle = uvAngle;
                    quad.ConvertUVsToSourceRect();
                    objectAffected = true;
                }
            }

            return objectAffected;
        }

        /// <summary>
        /// An else-if chain, so at most one action runs per call, in the order Escape, Home, Enter
        /// or middle button, Left, Up, Right or Down. Mouse dragging runs only when none of these
        /// fired. Each key action returns true.
        /// </summary>
        public bool UpdateInput(GameMouse gameMouse, bool mouseInWorkScene, ref bool AcceptUVs)
        {
            //
            //unload subTexture
            //
            if (editor.NewKeyPressed(Keys.Escape) == true)
            {
                box.ON = false;
                return true; //we affected the change
            }
            //
            //use the whole subTexture
            //
            else if (editor.NewKeyPressed(Keys.Home) == true)
            {
                uvMax = Vector2.One;
                uvMin = Vector2.Zero;
                uvAngle = 0;
                return true; //we affected the change
            }
            //
            //apply the subTexture uv
            //
            else if (editor.NewKeyPressed(Keys.Enter) == true || gameMouse.MiddlePressed() == true)
            {
                // Only ever set to true here; the caller must clear it after applying.
                AcceptUVs = true;
                return true; //we affected the change
            }
            //
            //flip the subTexture uv x
            //
            else if (editor.NewKeyPressed(Keys.Left) == true)
            {
                // Swapping the X of the two corners mirrors the rectangle horizontally; Up does
                // the same for Y.
                float holder = uvMax.X;
                uvMax.X = uvMin.X;
                uvMin.X = holder;
                return true; //we affected the change
            }
            //
            //flip the subTexture uv y
            //
            else if (editor.NewKeyPressed(Keys.Up) == true)
            {
                float holder = uvMax.Y;
                uvMax.Y = uvMin.Y;
                uvMin.Y = holder;
                return true; //we affected the change
            }
            //
            //rotate the subTexture uv
            //
            else if (editor.NewKeyPressed(Keys.Right) == true || editor.NewKeyPressed(Keys.Down) == true)
            {
                float r = (float)Math.PI / 2;
                // Down gives a negative quarter turn; if Right and Down are both new presses, Down
                // wins.
                if (editor.NewKeyPressed(Keys.Down) == true)
                    r = -r;


                //
                //get the quad rotation center
                //
                Vector2 half = 0.5f * (uvMax - uvMin);
                // The centre is the midpoint of the two corners; rotated corners are not clamped
                // by LimitUV.
                Vector2 position = half + uvMin;


                //rotate correctly depending on current angle
                uvAngle += r;

                // Both corners turn a quarter about the center, so a flip made earlier is kept.
                // For example, with the center at (0.5,0.5), a half extent of (0.25,0.25) and an
                // angle of 90 degrees, uvMax becomes (0.25,0.75) and uvMin becomes (0.75,0.25).
                uvMin = MathHelp.RotateVector(uvMin - position, r) + position;
                uvMax = MathHelp.RotateVector(uvMax - position, r) + position;


                return true; //we affected the change
            }

            return MoveUV(gameMouse, mouseInWorkScene);
        }



        /// <summary>
        /// Clamps each component into the 0 to 1 range.
        /// </summary>
        void LimitUV(ref Vector2 uvVec)
        {
            if (uvVec.X < 0)
                uvVec.X = 0;
            if (uvVec.Y < 0)
                uvVec.Y = 0;
            if (uvVec.X > 1)
                uvVec.X = 1;
            if (uvVec.Y > 1)
                uvVec.Y = 1;
        }
        //everything is done with uv corners
        public bool MoveUV(GameMouse gameMouse, bool mouseInWorkScene)
        {
            // Needs the mouse over the work scene. The left button moves uvMin and the right
            // button moves uvMax, and holding both moves both corners by the same amount.
            bool change = false;
            if (mouseInWorkScene)
            {
                bool left = gameMouse.LeftHeldAbs();
                bool right = gameMouse.RightHeldAbs();

                //move corner1
                Vector2 posChange = (uvMouseScale * gameMouse.PosDiff()) / camOfsZoom;
                // Screen Y grows opposite to UV Y here, so the vertical motion is inverted. For
                // example, at zoom 2 a 50 pixel drag moves a corner 0.025.
                posChange.Y = -posChange.Y;

                if (left)
                {
                    if (posChange != Vector2.Zero)
                    {
                        change = true;
                        uvMin += posChange;
                        LimitUV(ref uvMin);
                    }
                }

                //move corner2
                if (right)
                {
                    if (posChange != Vector2.Zero)
                    {
                        change = true;
                        uvMax += posChange;
                        LimitUV(ref uvMax);
                    }
                }
            }

            return change;
        }

        //not used
        public bool RotateUV(GameMouse gameMouse)
        {
            bool change = false;
            bool left = gameMouse.LeftHeld();
            Vector2 posChange = gameMouse.PosDiff() / editor.camInfo.Zoom;
            float rotationChange = 0.5f * (posChange.X + posChange.Y);
            if (left)
            {
                change = true;
            }
            return change;
        }

        public void Draw(GraphicsDeviceManager graphics, GameMouse gameMouse, DebugDraw ddraw)
        {
            // Draws only while the tool is on. Without a loaded preview texture, only the toggle
            // box is drawn.
            if (box.ON == true)
            {
                if (uvTexture != null)
                {
                    Vector2 camPos = new Vector2(camOfsPos.X, -camOfsPos.Y);
                    float sceneZoom = camOfsZoom;

                    //grey space around uv texture
                    LowGame.colorSquare.color = new Vector3(0.5f, 0.5f, 0.5f);
                    // The grey square matches the texture's size and panned position and is drawn
                    // first, so it sits behind the texture.
                    LowGame.colorSquare.HalfSize = uvTexture.HalfSize;
                    LowGame.colorSquare.Pos = uvTexture.Pos + camPos;

                    LowGame.colorSquare.Draw(graphics, Vector2.Zero, sceneZoom);

                    //uv texture
                    uvTexture.Draw(graphics, camPos, sceneZoom);







                    //
                    //uv box:
                    //
                    //flip uv y for screen based convert
                    Vector2 min = uvMin;
                    // UV Y is negated so that larger UV values go the other way in screen space,
                    // matching the inverted drag in MoveUV.
                    min.Y = -min.Y;
                    Vector2 max = uvMax;
                    max.Y = -max.Y;


                    Vector2 half = 0.5f * (max - min);

                    Vector2 offset = new Vector2(0.5f * uvTextureHalfSize + -camPos.X,
                        -0.5f * uvTextureHalfSize + camPos.Y);

                    Vector2 texPos = uvTexture.Pos + camPos;

                    Vector2 pos1 = (half + min) * uvTextureHalfSize - offset;
                    Vector2 pos2 = (half + max) * uvTextureHalfSize - offset;

                    Vector2 halfVec = new Vector2(0.5f * uvTextureHalfSize, 0.5f * uvTextureHalfSize);
                    // Corners map to screen as UV times 425 times zoom, plus the pan, shifted by
                    // half the viewport. With a 1280 by 720 viewport, no pan and zoom 1, UV (0,0)
                    // lands at (-640,360) and UV (1,1) at (-215,-65).
                    Vector2 min1 = (min) * uvTextureHalfSize * (sceneZoom) + new Vector2(camPos.X, -camPos.Y) +
                        new Vector2(-0.5f * editor.graphics.GraphicsDevice.Viewport.Width,
                        0.5f * editor.graphics.GraphicsDevice.Viewport.Height);
                    Vector2 max1 = (max) * uvTextureHalfSize * (sceneZoom) + new Vector2(camPos.X, -camPos.Y) +
                        new Vector2(-0.5f * editor.graphics.GraphicsDevice.Viewport.Width,
                        0.5f * editor.graphics.GraphicsDevice.Viewport.Height);

                    // Each corner gets two red bars, 8 long and 2 wide, one along each axis and
                    // offset half a length, marking which end is uvMin and which is uvMax.
                    ddraw.DrawScreenRect(min1 + Vector2.UnitX * 0.5f * boxFrameLength,
                        boxFrameLength, boxFrameWidth, 0, Vector3.UnitX);
                    ddraw.DrawScreenRect(min1 - Vector2.UnitY * 0.5f * boxFrameLength,
                        boxFrameWidth, boxFrameLength, 0, Vector3.UnitX);

                    ddraw.DrawScreenRect(max1 - Vector2.UnitX * 0.5f * boxFrameLength,
                        boxFrameLength, boxFrameWidth, 0, Vector3.UnitX);
                    ddraw.DrawScreenRect(max1 + Vector2.UnitY * 0.5f * boxFrameLength,
                        boxFrameWidth, boxFrameLength, 0, Vector3.UnitX);

                    // A white outline joins the two corners.
                    ddraw.DrawScreenRect(min1, max1, Vector3.One);

                    //border lines for uv texture
                    ddraw.DrawScreenRect(new Vector2(camPos.X-uvTextureHalfSize,uvTextureHalfSize-camPos.Y),
                        uvTextureHalfSize*sceneZoom, 0.5f*uvTextureHalfSize*sceneZoom, 0, Vector3.One);

                }
            }

            // The toggle box is drawn whether or not the tool is on.
            box.Draw(graphics, gameMouse);
        }

        public void Update(GraphicsDeviceManager graphics, GameMouse gameMouse)
        {
            // Only the toggle box reads the mouse here; UV editing happens in UpdateInput.
            box.Update(gameMouse);
        }
    }
}
