/*
 * Turns each frame's elapsed game time into scaled step sizes for game updates, handling pause,
 * single-step mode and slow motion. Update should run once per frame before any GetStep call: it
 * caps and stores the frame's milliseconds, advances totalSeconds, and eases slow motion back
 * toward real time through ReachRealTime. The GetStep methods then multiply that duration by
 * speedMod and debugSpeedMod. Pause saves speedMod in oldSpeedMod and zeroes it, so Unpause
 * restores the earlier rate. The slow-motion starters do nothing while paused or during debug slow
 * motion.
 */
using Microsoft.Xna.Framework.Audio;
using Microsoft.Xna.Framework;

public class FrameTime
{
    public float milliseconds = 0f;
    public float totalSeconds = 0f;
    
    public float oldSpeedMod = 1f;
    public float speedMod = 1.0f;
    public float debugSpeedMod = 1f;
    
    protected bool paused = false;
    public bool Paused { get { return paused; } }

    protected int stepsRemaining = 0;
    protected bool stepMode = false;
    public bool StepMode { get { return stepMode; } }

    public bool slowMoActive = false;
    public bool superSlowMoActive = false;
    public bool slowMoDebugActive = false;
    
    public float avgMs = 30f;
    /// <summary>
    /// Upper bound on a frame's milliseconds applied in Update; the GetStep methods clamp further,
    /// to 100 ms.
    /// </summary>
    public float stepCap = 400000f;
    private static float slowMoReturnTime = 0.002f;
    private static float slowMoStart = 0.5f;
    private static float superSlowMoStart = 0.01f;
    private static float heroSpeedMod = 0.8f;
    public static float realTime = 1f;

    public static float fakeMs = 16f;
    /// <summary>
    /// Clamp used by GetStepHeroMod, so the hero's step never uses more than 40 ms of frame time.
    /// </summary>
    private static float stepCapHero = 40f;

    public void Pause()
    {
        if (!paused)
        {
            oldSpeedMod = speedMod;
            paused = true;
            speedMod = 0f;
        }
    }

    public void Unpause()
    {
        if (paused)
        {
            speedMod = oldSpeedMod;
            paused = false;
        }
    }

    public void EnterStepMode()
    {
        if (!stepMode)
        {
            stepsRemaining = 0;
            stepMode = true;
        }
    }

    public void ExitStepMode()
    {
        if (stepMode)
        { 
            stepMode = false;
        }
    }

    /// <summary>
    /// Sets how many more frames Update will advance while step mode is on; each advancing Update
    /// decrements it.
    /// </summary>
    public void ProgressStepCount(int newCount)
    {
        stepsRemaining = newCount;
    }

    public float GetStepNoMod()
    {
        return milliseconds;
    }

    /// <summary>
    /// The 100 ms clamp keeps one long stall from producing a huge step; for example, 250 ms at
    /// speedMod 0.5 and debugSpeedMod 1 yields 50.
    /// </summary>
    public float GetStep()
    {
        float newMil = milliseconds;
        if (newMil > 100f)
        {
            newMil = 100f;
        }

        return speedMod * debugSpeedMod * newMil;
    }

    public float GetStep(LowObj testObj)
    {
        float newMil = milliseconds;
        if (newMil > 100f)
        {
            newMil = 100f;
        }

        return speedMod * debugSpeedMod * newMil;
    }

    public float GetStepHeroMod()
    {
        float newMil = milliseconds;
        if (newMil > stepCapHero)
        {
            newMil = stepCapHero;
        }

        // During ordinary slow motion (neither super nor debug), the hero regains 80% of the lost
        // speed. At speedMod 0.5 the factor is 0.5 + 0.8 * 0.5 = 0.9, so a 40 ms frame gives 36.
        // debugSpeedMod is not applied on this path.
        if (!paused && slowMoActive && !slowMoDebugActive)
        {
            if (superSlowMoActive)
            {
                return speedMod * debugSpeedMod * newMil;
            }
            else
            {
                float increaseAmount = heroSpeedMod * (1f - speedMod);
                float newHeroMod = (speedMod + increaseAmount);
                return newHeroMod * newMil;
            }
        }
        else
        {
            return speedMod * debugSpeedMod * newMil;
        }
    }

    public void ReachRealTime()
    {
        if (!paused)
        {
            if (!slowMoDebugActive && slowMoActive)
            {
                // Each unpaused frame raises speedMod by 0.002 per millisecond. From slowMoStart
                // 0.5 with 16 ms frames, that is 0.032 per frame, reaching realTime (1) after
                // about 16 frames, when both slow-motion flags clear.
                speedMod += milliseconds * slowMoReturnTime;
                if (speedMod > realTime)
                {
                    speedMod = realTime;
                    slowMoActive = false;
                    superSlowMoActive = false;
                }
            }
        }
    }

    public bool StartSuperSlowMo()
    {
        if (!paused && !slowMoDebugActive)
        {
            slowMoActive = true;
            superSlowMoActive = true;
            speedMod = superSlowMoStart;
            return true;
        }
        return false;
    }

    public bool StartSlowMo()
    {
        if (!paused && !slowMoDebugActive)
        {
            slowMoActive = true;
            superSlowMoActive = false;
            speedMod = slowMoStart;
            return true;
        }
        return false;
    }

    /// <summary>
    /// Debug slow motion scales debugSpeedMod instead of speedMod. Until Reset clears it, it blocks
    /// the other slow-motion starters and ReachRealTime's recovery.
    /// </summary>
    public bool StartDebugSlowMo()
    {
        if (!paused)
        {
            slowMoDebugActive = true;
            debugSpeedMod = slowMoStart;
            return true;
        }
        return false;
    }

    /// <summary>
    /// Leaves step mode, stepsRemaining and oldSpeedMod untouched.
    /// </summary>
    public void Reset()
    {
        paused = false;
        slowMoActive = false;
        superSlowMoActive = false;
        slowMoDebugActive = false;
        speedMod = 1f;
        debugSpeedMod = 1f;
    }

    /// <summary>
    /// In step mode with no steps left, milliseconds is 0, so every GetStep returns 0 and
    /// totalSeconds holds still.
    /// </summary>
    public void Update(GameTime gameTime)
    {
            // Outside step mode every frame advances; in step mode a frame advances only while
            // stepsRemaining is positive.
            if (!stepMode || stepsRemaining > 0)
            {
                milliseconds = (float)gameTime.ElapsedGameTime.TotalMilliseconds;
                if (milliseconds > stepCap)
                {
                    milliseconds = stepCap;
                }
                totalSeconds += 0.001f * milliseconds;
                ReachRealTime();
                if (stepMode)
                {
                    --stepsRemaining;
                }
            }
            else
            {
                milliseconds = 0f;
            }
    }
}
