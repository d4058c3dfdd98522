using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;

/// <summary>
/// The mouse as the editor reads it: this frame's state and the last one, so presses are edges
/// and PosDiff is the move since the last Update. pos is in window pixels, +Y down.
/// </summary>
public class GameMouse
{
    public Vector2 pos = Vector2.Zero;
    /// <summary>
    /// Half size of the pick box around the pointer, in pixels.
    /// </summary>
    public Vector2 halfSize = new Vector2(4, 4);

    private Vector2 oldPos = Vector2.Zero;
    private MouseState state;
    private MouseState oldState;

    public GameMouse()
    {
    }

    /// <summary>
    /// Call once a frame; reads MonoGame's Mouse.
    /// </summary>
    public void Update()
    {
        Update(Mouse.GetState());
    }

    /// <summary>
    /// Keeps the previous state and takes newState as this frame's.
    /// </summary>
    public void Update(MouseState newState)
    {
        oldState = state;
        oldPos = pos;
        state = newState;
        pos = new Vector2(state.X, state.Y);
    }

    /// <summary>
    /// True only on the frame the left button goes down.
    /// </summary>
    public bool LeftPressed()
    {
        return state.LeftButton == ButtonState.Pressed && oldState.LeftButton != ButtonState.Pressed;
    }

    public bool MiddlePressed()
    {
        return state.MiddleButton == ButtonState.Pressed && oldState.MiddleButton != ButtonState.Pressed;
    }

    /// <summary>
    /// Held this frame and the last, so a drag in progress; false on the frame of the press.
    /// </summary>
    public bool LeftHeld()
    {
        return state.LeftButton == ButtonState.Pressed && oldState.LeftButton == ButtonState.Pressed;
    }

    /// <summary>
    /// Held this frame, whatever the last frame was (the raw button state).
    /// </summary>
    public bool LeftHeldAbs()
    {
        return state.LeftButton == ButtonState.Pressed;
    }

    public bool RightHeldAbs()
    {
        return state.RightButton == ButtonState.Pressed;
    }

    /// <summary>
    /// Pixels moved since the last Update, +Y up as in MouseScreenPos.
    /// </summary>
    public Vector2 PosDiff()
    {
        return new Vector2(pos.X - oldPos.X, oldPos.Y - pos.Y);
    }

    /// <summary>
    /// The pointer now, in pixels from the viewport centre, +Y up.
    /// </summary>
    public static Vector2 MouseScreenPos(GraphicsDeviceManager graphics)
    {
        MouseState mstate = Mouse.GetState();
        Viewport viewport = graphics.GraphicsDevice.Viewport;
        return new Vector2(mstate.X - 0.5f * viewport.Width, 0.5f * viewport.Height - mstate.Y);
    }
}
