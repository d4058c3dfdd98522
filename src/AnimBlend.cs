/*
 * Times a blend toward a target frame: Setup restarts the timer with a duration, Update adds each
 * step and reports whether time remains, and BlendAmount returns elapsed time over duration as a
 * fraction.
 */
using Microsoft.Xna.Framework;

public class AnimBlend
{
    public static float defaultBlendTime = 200.0f;
    private float timer;
    private float endTime;
    public float blendFrame;
    public bool finished = true;

	public AnimBlend()
    {
		Setup(AnimBlend.defaultBlendTime, 1.0f);
    }

    public void Setup(float blendTime, float newFrame)
    {
        endTime = blendTime;
        timer = 0.0f;
        blendFrame = newFrame;
        finished = false;
    }

    public float BlendAmount()
    {
        return MathHelper.Lerp(0.0f, 1.0f, timer / endTime);
    }

	// Returns true if still blending
	public bool Update(float step)
    {
        timer += step;
        if (timer > endTime)
        {
            return false;
        }
        else
            return true;
    }

    public void SetFinished()
    {
        // Jumping the timer to the end makes BlendAmount return 1.
        timer = endTime;
        finished = true;
    }
}
