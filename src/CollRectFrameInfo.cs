using Microsoft.Xna.Framework;

/// <summary>
/// A rectangle's corners, cached for the frame in which they were built. LowGame.Update starts a
/// new frame, so a shape that moved is never tested against last frame's corners.
/// </summary>
public class CollRectFrameInfo
{
    public static int currentFrame = 0;

    public Vector2[] pts = new Vector2[4];
    int frame = -1;

    public bool ValidInfo()
    {
        return frame == currentFrame;
    }

    public void Reset()
    {
        frame = currentFrame;
    }
}
