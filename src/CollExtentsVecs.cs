/*
 * Holds two reusable four-element Vector2 arrays tagged with a thread index; setting ThreadIndex
 * writes the same value to both index fields.
 */
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;

public class CollExtentsVecs
{
    public Vector2[] vecPts = null;
    public Vector2[] vecOtherPts = null;

    public int threadIndex = 0;
    public int checkThreadIndex = 0;
    public int ThreadIndex { get { return threadIndex; } set { threadIndex = value; checkThreadIndex = value; } }
        
    public CollExtentsVecs(int newThreadIndex)
    {
        vecPts = new Vector2[4];
        vecOtherPts = new Vector2[4];
        ThreadIndex = newThreadIndex;
    }

}
