/*
 * Shows a message for a limited time. Writing ShowString puts the text into a TBox and restarts a
 * countdown, Update subtracts each time step from it, and Draw renders the box only while the
 * countdown is above zero.
 */
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Content;
using Microsoft.Xna.Framework.Input;

public class GameConsole
{
    //Vars
    //Internal
    private Vector2 pos;
    private TBox box;

    /// <summary>
    /// This is the countdown start, in the same units as the timeStep given to Update; at 100 per
    /// step it lasts twenty Update calls.
    /// </summary>
    private static float defaultShowTime = 2000;
    private float showTime = 0;

    //External
    public string ShowString
    {
        get { return box.Text; }
        set { box.Text = value; showTime = defaultShowTime; }
    }//ShowString

    //Functions
    //External
    public GameConsole(Vector2 newPos, Vector3 newColor, BitmapFont newFont, BEffect newSquare)
    {
        pos = newPos;
        box = new TBox("", newPos, newColor, newFont, newSquare);
    }//constructor

    public void Draw(GraphicsDeviceManager graphics, DebugDraw ddraw)
    {
        if (showTime > 0)
        {
            box.Draw(graphics, null);
        }//if
    }//Draw

    public void Update(float timeStep)
    {
        if (showTime > 0)
        {
            showTime -= timeStep;
        }//if
    }//Update
}//GameConsole
