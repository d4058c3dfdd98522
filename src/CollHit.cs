/*
 * Records one collision query's result: whether anything was hit, the object and nodes involved,
 * contact point, normal, fraction t and inside/outside flags.
 */
using Microsoft.Xna.Framework;

public class CollHit
{
    private static float defaultT = 1.0f;
    public bool hit = false;
    public LowObj gameObj = null;
    public CollNode collNode = null;
    public CollNode callerCollNode = null;
    public Vector2 pos = Vector2.Zero;
    public Vector2 normal = Vector2.Zero;
    public float t = 1.0f;
    public bool startInside = false;
    public bool allInside = false;
    public bool allOutside = false;

    /// <summary>
    /// Restores the defaults for reuse but leaves callerCollNode unchanged.
    /// </summary>
    public void Reset()
    {
        hit = false;
        gameObj = null;
        collNode = null;
        pos = Vector2.Zero;
        normal = Vector2.Zero;
        t = defaultT;
        startInside = false;
        allInside = false;
        allOutside = false;
    }
}
