/*
 * Holds a keyboard key for each gamepad input. KeyboardDPad groups the four direction keys.
 * KeyboardControls stores one Keys value per face button, shoulder, Back, Start, trigger and stick
 * click, and builds its KeyboardDPad from the last four constructor arguments. Neither class reads
 * the keyboard; they only carry the chosen keys for other code to test.
 */
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Input;    //Gamepad
using Microsoft.Xna.Framework.Content;

public class KeyboardDPad
{
    public Keys keyUp;
    public Keys keyDown;
    public Keys keyLeft;
    public Keys keyRight;

    public KeyboardDPad(Keys newKeyUp, Keys newKeyDown, Keys newKeyLeft, Keys newKeyRight)
    {
        keyUp = newKeyUp;
        keyDown = newKeyDown;
        keyLeft = newKeyLeft;
        keyRight = newKeyRight;
    }//constructor
}//KeyboardDPad

public class KeyboardControls
{
    //Interface
    public Keys keyA;
    public Keys keyB;
    public Keys keyX;
    public Keys keyY;

    public Keys keyLeftShoulder;
    public Keys keyRightShoulder;

    public Keys keyBack;
    public Keys keyStart;

    /// <summary>
    /// A gamepad trigger gives a range of values, but here each trigger is a single key, so it can
    /// only be fully pressed or released.
    /// </summary>
    public Keys keyLeftTrigger;
    public Keys keyRightTrigger;

    public Keys keyLeftStick;
    public Keys keyRightStick;

    public KeyboardDPad dpad;

    /// <summary>
    /// All sixteen arguments are Keys, so swapping two of them still compiles but maps the keys to
    /// the wrong buttons. The last four go to the dpad in the order up, down, left, right.
    /// </summary>
    public KeyboardControls(Keys newKeyA, Keys newKeyB, Keys newKeyX, Keys newKeyY,
                            Keys newKeyLeftShoulder, Keys newKeyRightShoulder,
                            Keys newKeyBack, Keys newKeyStart,
                            Keys newKeyLeftTrigger, Keys newKeyRightTrigger,
                            Keys newKeyLeftStick, Keys newKeyRightStick,
                            Keys newKeyUpDpad, Keys newKeyDownDpad, Keys newKeyLeftDpad, Keys newKeyRightDpad)
    {
        keyA = newKeyA;
        keyB = newKeyB;
        keyX = newKeyX;
        keyY = newKeyY;

        keyLeftShoulder = newKeyLeftShoulder;
        keyRightShoulder = newKeyRightShoulder;

        keyBack = newKeyBack;
        keyStart = newKeyStart;

        keyLeftTrigger = newKeyLeftTrigger;
        keyRightTrigger = newKeyRightTrigger;

        keyLeftStick = newKeyLeftStick;
        keyRightStick = newKeyRightStick;

        dpad = new KeyboardDPad(newKeyUpDpad, newKeyDownDpad, newKeyLeftDpad, newKeyRightDpad);
    }//constructor
}//KeyboardControls
