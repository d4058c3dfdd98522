/*
 * A keyboard-bound toggle button built on TBox. Each time the editor reports a new press of
 * selectKey while the box is Active, the inherited ON flag flips, and PostUpdate reports that it
 * changed. When ON and exclusiveOn are both set, Draw draws the button and then repeats its label
 * beside the mouse cursor.
 */
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Input;

namespace Low
{

    //the menu buttons
    public class ChangeBox : TBox
    {
        protected Keys selectKey;
        protected LowGame editor;

        public Keys SelectKey
        {
            get
            {
                return selectKey;
            }
        }

        public bool sceneUpdate = true;
        public bool exclusiveOn = true;

        public ChangeBox(LowGame newEditor, string newText, Keys newKey, Vector2 newPos, Vector3 newColor, BitmapFont newFont,
            BEffect newSquare)
            : base(newText, newPos, newColor, newFont, newSquare)
        {
            editor = newEditor;
            selectKey = newKey;
            onCallback = null;
        }

        public override bool PostUpdate(GameMouse gameMouse)
        {
            // True only on the call where ON was flipped; an inactive box ignores its key and
            // always returns false.
            bool result = false;
            if (Active == true)
            {
                if (editor.NewKeyPressed(selectKey) == true)
                {
                    if (ON == false)
                        ON = true;
                    else
                        ON = false;

                    result = true;
                }
            }
            return result;
        }

        static float drawMouseTextOfs = 6;
        static Vector3 mouseTextColor = new Vector3(1, 1, 1);
        public override void Draw(GraphicsDeviceManager graphics, GameMouse gameMouse)
        {
            base.Draw(graphics, gameMouse);

            //draw this text over the mouse
            if (ON == true && exclusiveOn == true)
            {
                // The label is offset 6 units on both axes from the cursor, then mapped by the
                // editor from mouse space into HUD font space before drawing.
                Vector2 mp = new Vector2(gameMouse.pos.X + drawMouseTextOfs
                    , gameMouse.pos.Y + drawMouseTextOfs);

                editor.ConvertHudFontToScreen(ref mp);

                Color mouseTextColorColor = new Color(mouseTextColor);

                Quad.PreDrawString(graphics);
                font.DrawStringShadowed(text, mp, mouseTextColorColor, 0, 1, Vector2.Zero);
                Quad.PostDrawString(graphics);
            }
        }
    }
  

}
