/*
 * Holds a 2D box as max and min corners and draws it for debugging as a rectangle. The selected
 * variants enlarge the drawn size by a fixed margin. Camera and IgnoreCamera variants differ only
 * in the final argument passed to DrawRectInternal, 2 versus 0.
 */
using System;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Audio;
using Microsoft.Xna.Framework.Input;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Content;
using EHelp;

public class BBox
{
    /// <summary>
    /// Added to each absolute max component, so a max of (10, 5) draws selected as (12, 7).
    /// </summary>
    protected static float selectedRad = 2;
    
    protected Vector2 max;
    protected Vector2 min;

    public Vector2 Max { get { return max; } set { max = value; } }
    public Vector2 Min { get { return min; } set { min = value; } }

    /// <summary>
    /// The midpoint of the corners. For example, max (4, 6) and min (-2, 2) give (1, 4).
    /// </summary>
    public Vector2 Center { get { return new Vector2((max.X + min.X) * .5f, (max.Y + min.Y) * .5f); } }

    public BBox(Vector2 newMax, Vector2 newMin)
    {
        max = newMax;
        min = newMin;
    }

    public void DebugDraw(Vector2 ofsPos, DebugDraw ddraw, Vector3 color)
    {
        // Only the absolute values of max are passed as the size. Min does not affect drawing.
        ddraw.DrawRectInternal(ofsPos, Math.Abs(this.max.X), Math.Abs(this.max.Y), 0.0f, color, 2);
    }

    public void DebugDrawSelected(Vector2 ofsPos, DebugDraw ddraw, Vector3 color)
    {
        ddraw.DrawRectInternal(ofsPos, Math.Abs(this.max.X) + BBox.selectedRad, Math.Abs(this.max.Y) + BBox.selectedRad, 0.0f, color, 2);
    }

    public void DebugDrawIgnoreCamera(Vector2 ofsPos, DebugDraw ddraw, Vector3 color)
    {
        ddraw.DrawRectInternal(ofsPos, Math.Abs(this.max.X), Math.Abs(this.max.Y), 0.0f, color, 0);
    }

    public void DebugDrawSelectedIgnoreCamera(Vector2 ofsPos, DebugDraw ddraw, Vector3 color)
    {
        ddraw.DrawRectInternal(ofsPos, Math.Abs(this.max.X) + BBox.selectedRad, Math.Abs(this.max.Y) + BBox.selectedRad, 0.0f, color, 0);
    }
}
