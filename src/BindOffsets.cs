/*
 * Plain holder for a binding's position, angle, scale, tint and alpha offsets.
 */
using Microsoft.Xna.Framework;

public class BindOffsets
{
    public Vector2 pos;
    public float angle;
    public Vector2 scale;
    public Vector3 tint;
    public float alpha;

    public BindOffsets()
    {
    }
}
