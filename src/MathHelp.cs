using System;
using Microsoft.Xna.Framework;

/// <summary>
/// Angle helpers shared by the joints, quads, collision shapes and verlet chains.
/// </summary>
public static class MathHelp
{
    public const float C_PI = (float)Math.PI;
    public const float C_HALFPI = (float)(Math.PI / 2.0);

    /// <summary>
    /// Turns v counter-clockwise by a radians.
    /// </summary>
    public static Vector2 RotateVector(Vector2 v, float a)
    {
        float c = (float)Math.Cos(a);
        float s = (float)Math.Sin(a);
        return new Vector2(v.X * c - v.Y * s, v.X * s + v.Y * c);
    }

    public static Vector2 AngToVector(float a)
    {
        return new Vector2((float)Math.Cos(a), (float)Math.Sin(a));
    }

    /// <summary>
    /// Wraps an angle into [0, 2 pi).
    /// </summary>
    public static double ConvertAngle(double a)
    {
        a = a % (2.0 * Math.PI);
        return (a < 0) ? a + 2.0 * Math.PI : a;
    }
}
