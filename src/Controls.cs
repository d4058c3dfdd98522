/*
 * Converts gamepad, keyboard and mouse input into one gamepad-shaped snapshot of buttons,
 * triggers, a d-pad and two sticks. ControlsDPad holds a direction vector and its magnitude,
 * filled from an analog stick, a digital pad, bound keys or the mouse. Controls owns three
 * ControlsDPad objects and copies buttons and triggers from a GamePadState, another Controls or
 * keyboard bindings. Vibration works in steps: SetVibration starts a countdown, Update decrements
 * it each frame and calls StopVibration when it runs out. Static helpers test a raw GamePadState
 * for held buttons or fresh presses, treating triggers as buttons through a threshold.
 */
using System;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Input;
using Microsoft.Xna.Framework.Graphics;

public class ControlsDPad
{
    /// <summary>
    /// Length of dir, kept in step by the Dir setter, Zero and every Set overload; the digital and
    /// mouse sources hold it at 0 or 1.
    /// </summary>
    protected float mag;
    public float Mag { get { return mag; } }
    public Vector2 Dir
    {
        get
        {
            return dir;
        }
        set
        {
            dir = value;
            if (dir != Vector2.Zero)
            {
                mag = dir.Length();
            }
            else
            {
                mag = 0;
            }
        }
    }
    /// <summary>
    /// True while the left mouse button was already held on the previous Set(MouseState) call; this
    /// is how the first pressed frame is told apart from later ones.
    /// </summary>
    private bool mouseActive = false;

    private Vector2 oldMousePos;
    protected Vector2 dir;

    public ControlsDPad()
    {
        Zero();
    }

    public void Zero()
    {
        dir = Vector2.Zero;
        mag = 0;
        oldMousePos = Vector2.Zero;
    }

    /// <summary>
    /// dir is a Vector2 struct, so this copies values; later changes to the source pad do not reach
    /// this one.
    /// </summary>
    public void Set(ControlsDPad dpad)
    {
        mag = dpad.Mag;
        dir = dpad.Dir;
    }

    /// <summary>
    /// The analog stick vector is kept unnormalized so mag gives the deflection: (0.3, 0.4) yields
    /// mag 0.5 and (0.6, 0.8) yields mag 1.
    /// </summary>
    public void Set(Vector2 padDir)
    {
        mag = padDir.Length();
        dir = padDir;
    }

    /// <summary>
    /// Because of the else-if chains, Left wins over Right and Down over Up when both are held.
    /// Down maps to -Y and Up to +Y. A diagonal such as Left+Up gives (-1, 1) and mag 2; that is
    /// clamped to mag 1 and dir normalized to about (-0.707, 0.707).
    /// </summary>
    public void Set(GamePadDPad dpad)
    {
        mag = 0.0f;
        dir = Vector2.Zero;

        if (dpad.Left == ButtonState.Pressed)
        {
            dir.X = -1.0f;

            mag += 1.0f;
        }
        else if (dpad.Right == ButtonState.Pressed)
        {
            dir.X = 1.0f;

            mag += 1.0f;
        }

        if (dpad.Down == ButtonState.Pressed)
        {
            dir.Y = -1.0f;

            mag += 1.0f;
        }
        else if (dpad.Up == ButtonState.Pressed)
        {
            dir.Y = 1.0f;

            mag += 1.0f;
        }

        if (mag > 1.0f)
        {
            mag = 1.0f;

            dir.Normalize();
        }
    }

    /// <summary>
    /// Uses the same rules as the GamePadDPad overload, but polls the keyboard itself at call time
    /// and tests the four keys bound in kdpad.
    /// </summary>
    public void Set(KeyboardDPad kdpad)
    {
        KeyboardState kstate = Keyboard.GetState();

        mag = 0.0f;

        dir = Vector2.Zero;

        if (kstate.IsKeyDown(kdpad.keyLeft)) { dir.X = -1.0f; mag += 1.0f; }
        else if (kstate.IsKeyDown(kdpad.keyRight)) { dir.X = 1.0f; mag += 1.0f; }

        if (kstate.IsKeyDown(kdpad.keyDown)) { dir.Y = -1.0f; mag += 1.0f; }
        else if (kstate.IsKeyDown(kdpad.keyUp)) { dir.Y = 1.0f; mag += 1.0f; }

        if (mag > 1)
        {
            mag = 1;

            dir.Normalize();
        }
    }

    /// <summary>
    /// While the left button is held, mag is 1 however far away the cursor is. On the first pressed
    /// frame the direction is the facing side, so a facingDirX of -1 gives (-1, 0). On later frames
    /// it points along GameMouse.MouseScreenPos and is normalized. On release both fields read
    /// zero.
    /// </summary>
    public void Set(MouseState mstate, int facingDirX, GraphicsDeviceManager graphics)
    {
        mag = 0.0f;

        dir = Vector2.Zero;

        if (mstate.LeftButton == ButtonState.Pressed)
        {
            mag = 1.0f;

            if (mouseActive == false)
            {
                mouseActive = true;

                dir = facingDirX * Vector2.UnitX;
            }
            else
            {
                dir = GameMouse.MouseScreenPos(graphics);

                // Normalizing a zero vector would divide by zero, so a zero screen position falls
                // back to the facing direction.
                if (dir == Vector2.Zero)
                {
                    dir = facingDirX * Vector2.UnitX;
                }
                else dir.Normalize();
            }
        }
        else
        {
            oldMousePos = Vector2.Zero;

            // Clearing the flag makes the next press start again from the facing direction.
            mouseActive = false;
        }
    }
}

public class Controls
{
    public static float minStickMove = 0.25f;
    public static float minStickMoveRun = 0.25f;
    public static float minStickMoveRestrained = 0.50f;

    public static float triggerFudge = 0.1f;
    /// <summary>
    /// Triggers count as pressed only when strictly above this value: 0.3 is down, 0.25 is not.
    /// </summary>
    public static float triggerDown = 0.25f;

    
    protected ButtonState buttonA;
    protected ButtonState buttonB;
    protected ButtonState buttonX;
    protected ButtonState buttonY;
    protected ButtonState buttonLeftShoulder;
    protected ButtonState buttonRightShoulder;
    protected ButtonState buttonBack;
    protected ButtonState buttonStart;

    protected ControlsDPad dPad;

    protected ButtonState buttonLeftStick;
    protected ControlsDPad leftStick;
    
    protected ButtonState buttonRightStick;
    protected ControlsDPad rightStick;
    
    protected float leftTrigger;
    protected float rightTrigger;

    /// <summary>
    /// Cast to PlayerIndex when vibration is sent, so it selects which pad's motors are driven.
    /// </summary>
    public int PlayerIndexActual
    {
        get { return playerIndexActual; }
        set { playerIndexActual = value; }
    }

    public bool UsesKeyboardControls { get { return usesKeyboardControls; } }

    public ButtonState ButtonA { get { return buttonA; } }
    
    public ButtonState ButtonB { get { return buttonB; } }

    public ButtonState ButtonX { get { return buttonX; } }

    public ButtonState ButtonY { get { return buttonY; } }

    public ButtonState ButtonLeftShoulder { get { return buttonLeftShoulder; } }

    public ButtonState ButtonRightShoulder { get { return buttonRightShoulder; } }

    public ButtonState ButtonBack { get { return buttonBack; } }

    public ButtonState ButtonStart { get { return buttonStart; } }

    public ControlsDPad DPad { get { return dPad; } }

    public ButtonState ButtonLeftStick { get { return buttonLeftStick; } }

    public ControlsDPad LeftStick { get { return leftStick; } }
    
    public ButtonState ButtonRightStick { get { return buttonRightStick; } }

    public ControlsDPad RightStick { get { return rightStick; } }

    public float LeftTrigger
    {
        get { return leftTrigger; }
        set { leftTrigger = value; }
    }

    public float RightTrigger
    {
        get { return rightTrigger; }
        set { rightTrigger = value; }
    }

    /// <summary>
    /// Countdown for the current vibration, decremented in Update.
    /// </summary>
    private float shakeTimer = 0.0f;
    /// <summary>
    /// Last motor values sent to the hardware; SetVibration compares against them to skip repeat
    /// calls.
    /// </summary>
    private float oldLeftMotor = 0.0f;
    private float oldRightMotor = 0.0f;

    protected int playerIndexActual = 0;

    protected bool usesKeyboardControls = false;

    /// <summary>
    /// The three pads must exist before Zero runs, because Zero calls Zero on each of them.
    /// </summary>
    public Controls()
    {
        dPad = new ControlsDPad();
        leftStick = new ControlsDPad();
        rightStick = new ControlsDPad();

        Zero();        
    }

    /// <summary>
    /// Resets the snapshot and the vibration bookkeeping but sends nothing to the hardware;
    /// StopVibration does that.
    /// </summary>
    public void Zero()
    {
        usesKeyboardControls = false;
        
        dPad.Zero();

        leftStick.Zero();

        rightStick.Zero();

        buttonA = ButtonState.Released;
        buttonB = ButtonState.Released;
        buttonX = ButtonState.Released;
        buttonY = ButtonState.Released;
        buttonBack = ButtonState.Released;
        buttonStart = ButtonState.Released;
        buttonLeftStick = ButtonState.Released;
        buttonRightStick = ButtonState.Released;
        buttonLeftShoulder = ButtonState.Released;
        buttonRightShoulder = ButtonState.Released;
        rightTrigger = 0.0f;
        leftTrigger = 0.0f;

        shakeTimer = 0.0f;

        oldLeftMotor = 0.0f;

        oldRightMotor = 0.0f;
    }

    /// <summary>
    /// Sticks keep their analog vectors, while the d-pad goes through the digital conversion with
    /// clamping and normalizing.
    /// </summary>
    public void Set(GamePadState newPad)
    {
        usesKeyboardControls = false;

        buttonA = newPad.Buttons.A;
        buttonB = newPad.Buttons.B;
        buttonX = newPad.Buttons.X;
        buttonY = newPad.Buttons.Y;
        buttonBack = newPad.Buttons.Back;
        buttonStart = newPad.Buttons.Start;
        buttonLeftStick = newPad.Buttons.LeftStick;
        buttonRightStick = newPad.Buttons.RightStick;
        buttonLeftShoulder = newPad.Buttons.LeftShoulder;
        buttonRightShoulder = newPad.Buttons.RightShoulder;
        rightTrigger = newPad.Triggers.Right;
        leftTrigger = newPad.Triggers.Left;

        dPad.Set(newPad.DPad);

        leftStick.Set(newPad.ThumbSticks.Left);

        rightStick.Set(newPad.ThumbSticks.Right);
    }

    /// <summary>
    /// Reads the other instance's fields directly and copies the pads by value into this object's
    /// own ControlsDPad instances. usesKeyboardControls is set to false even when the source came
    /// from the keyboard.
    /// </summary>
    public void Set(Controls newPad)
    {
        usesKeyboardControls = false;

        buttonA = newPad.buttonA;
        buttonB = newPad.buttonB;
        buttonX = newPad.buttonX;
        buttonY = newPad.buttonY;
        buttonBack = newPad.buttonBack;
        buttonStart = newPad.buttonStart;
        buttonLeftStick = newPad.buttonLeftStick;
        buttonRightStick = newPad.buttonRightStick;
        buttonLeftShoulder = newPad.buttonLeftShoulder;
        buttonRightShoulder = newPad.buttonRightShoulder;
        rightTrigger = newPad.rightTrigger;
        leftTrigger = newPad.leftTrigger;

        dPad.Set(newPad.dPad);

        leftStick.Set(newPad.leftStick);

        rightStick.Set(newPad.rightStick);
    }

    /// <summary>
    /// Keyboard triggers are digital, either 0 or 1. The mouse drives the left stick; the right
    /// stick has no keyboard source and reads zero.
    /// </summary>
    public void Set(KeyboardControls kcontrols, int facingDirX, GraphicsDeviceManager graphics)
    {
        usesKeyboardControls = true;

        // Both devices are polled once here, so all buttons and triggers come from one snapshot;
        // dPad.Set polls the keyboard again on its own.
        KeyboardState kstate = Keyboard.GetState();
        MouseState mstate = Mouse.GetState();

        buttonA = kstate.IsKeyDown(kcontrols.keyA) ? ButtonState.Pressed : ButtonState.Released;

        buttonB = kstate.IsKeyDown(kcontrols.keyB) ? ButtonState.Pressed : ButtonState.Released;
        buttonX = kstate.IsKeyDown(kcontrols.keyX) ? ButtonState.Pressed : ButtonState.Released;
        buttonY = kstate.IsKeyDown(kcontrols.keyY) ? ButtonState.Pressed : ButtonState.Released;
        buttonLeftShoulder = kstate.IsKeyDown(kcontrols.keyLeftShoulder) ? ButtonState.Pressed : ButtonState.Released;
        buttonRightShoulder = kstate.IsKeyDown(kcontrols.keyRightShoulder) ? ButtonState.Pressed : ButtonState.Released;
        buttonBack = kstate.IsKeyDown(kcontrols.keyBack) ? ButtonState.Pressed : ButtonState.Released;
        buttonStart = kstate.IsKeyDown(kcontrols.keyStart) ? ButtonState.Pressed : ButtonState.Released;
        buttonLeftStick = kstate.IsKeyDown(kcontrols.keyLeftStick) ? ButtonState.Pressed : ButtonState.Released;
        buttonRightStick = kstate.IsKeyDown(kcontrols.keyRightStick) ? ButtonState.Pressed : ButtonState.Released;
        
        rightTrigger = kstate.IsKeyDown(kcontrols.keyRightTrigger) ? 1.0f : 0.0f;
        leftTrigger = kstate.IsKeyDown(kcontrols.keyLeftTrigger) ? 1.0f : 0.0f;

        dPad.Set(kcontrols.dpad);

        // The left mouse button drives the left stick, with facingDirX giving the direction on the
        // first pressed frame.
        leftStick.Set(mstate, facingDirX, graphics);

        rightStick.Zero();
    }

    /// <summary>
    /// Zeroing the cached motor values means the next SetVibration with any nonzero value is sure
    /// to reach the hardware.
    /// </summary>
    public void StopVibration()
    {
        shakeTimer = 0.0f;

        oldLeftMotor = 0.0f;

        oldRightMotor = 0.0f;

        GamePad.SetVibration((PlayerIndex)playerIndexActual, 0.0f, 0.0f);
    }

    /// <summary>
    /// The timer is restarted on every call, but the hardware is told only when the pair differs
    /// from the cached one. Calling (0.5, 0.5, 1) twice sends once and extends the time. A
    /// newShakeTime of 0 or less is never counted down by Update.
    /// </summary>
    public void SetVibration(float leftMotor, float rightMotor, float newShakeTime)
    {
        shakeTimer = newShakeTime;

        if (leftMotor != oldLeftMotor || rightMotor != oldRightMotor)
        {
            oldLeftMotor = leftMotor;

            oldRightMotor = rightMotor;

            GamePad.SetVibration((PlayerIndex)playerIndexActual, leftMotor, rightMotor);
        }
    }

    /// <summary>
    /// Must run each frame for timed vibration to end; it subtracts the frame step and stops the
    /// motors once the timer reaches zero or below.
    /// </summary>
    public void Update(FrameTime frameTime)
    {
        if (shakeTimer > 0.0f)
        {
            shakeTimer -= frameTime.GetStepNoMod();

            if (shakeTimer <= 0.0f)
            {
                StopVibration();
            }
        }
    }

    /// <summary>
    /// Edge test: true only on the frame a button goes from up to down. For triggers, 0.2 to 0.4 is
    /// a press, but 0.4 to 0.6 is not. A disconnected current pad gives false; oldpad's connection
    /// is not checked.
    /// </summary>
    public static bool PadButtonPressed(GamePadState pad, GamePadState oldpad, Buttons button)
    {
        if (pad.IsConnected)
        {
            if (button == Buttons.RightTrigger)
            {
                return pad.Triggers.Right > triggerDown && oldpad.Triggers.Right <= triggerDown;
            }
            else if (button == Buttons.LeftTrigger)
            {
                return pad.Triggers.Left > triggerDown && oldpad.Triggers.Left <= triggerDown;
            }
            else
            {
                return pad.IsButtonDown(button) && oldpad.IsButtonUp(button);
            }
        }

        return false;
    }

    /// <summary>
    /// Held test using the same trigger threshold as PadButtonPressed; a disconnected pad reads as
    /// not held.
    /// </summary>
    public static bool PadButtonDown(GamePadState pad, Buttons button)
    {
        if (pad.IsConnected)
        {        
            if (button == Buttons.RightTrigger)
            {
                return pad.Triggers.Right > triggerDown;
            }
            else if (button == Buttons.LeftTrigger)
            {
                return pad.Triggers.Left > triggerDown;
            }
            else
            {
                return pad.IsButtonDown(button);
            }
        }

        return false;
    }
}
