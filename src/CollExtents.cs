using System;
using Microsoft.Xna.Framework;

/// <summary>
/// An axis-aligned box widened point by point through CollHelp's Gather calls, and the per-thread
/// scratch corners that those calls use.
/// </summary>
public class CollExtents
{
    public Vector2 min, max;

    public static CollExtentsVecs[] extentsVecs = null;

    /// <summary>
    /// One scratch set per thread index the engine uses, up to loadingProcessorIndex.
    /// </summary>
    public static void InitStatics()
    {
        if (extentsVecs != null)
        {
            return;
        }
        extentsVecs = new CollExtentsVecs[Math.Max(LowGame.maxThreads, LowGame.loadingProcessorIndex) + 1];
        for (int i = 0; i < extentsVecs.Length; i++)
        {
            extentsVecs[i] = new CollExtentsVecs(i);
        }
    }

    public CollExtents()
    {
        Reset();
    }

    /// <summary>
    /// min starts above and max below any real coordinate, so the first gathered point sets both.
    /// </summary>
    public void Reset()
    {
        min = new Vector2(CollHelp.megaNumber, CollHelp.megaNumber);
        max = new Vector2(-CollHelp.megaNumber, -CollHelp.megaNumber);
    }

    /// <summary>
    /// Half the diagonal of the box.
    /// </summary>
    public float GetRadius()
    {
        return 0.5f * (max - min).Length();
    }
}
