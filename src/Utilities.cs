/*
 * Tests 2D shapes for overlap: line segments, rectangles (axis-aligned or rotated), quads, circles
 * and points. A small record type saves and loads animation names, and a byte buffer class sits
 * alongside. Rotated rectangles are first turned into four corner points by GetRectPoints, in a
 * fixed winding order, and the edge-crossing, containment and extents helpers all work on those
 * corner arrays. Corner arrays come either from a CollRectFrameInfo, recomputed only when it
 * reports invalid, or from per-thread scratch arrays in CollExtents.extentsVecs picked by
 * threadIndex. Results go into a shared CollHit, and the line-based tests accept a contact only
 * when its fraction t is no larger than the CollHit's current t.
 */
using System;
using System.Linq;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Audio;
using Microsoft.Xna.Framework.Content;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;
using System.IO;
using EHelp;

/// <summary>
/// Holds a file version, a reference pose name and a list of animation names, written as text lines
/// by Save and read back in the same order by Load.
/// </summary>
public class GameplayData
{
    public float fileVersion = 0;
    protected string refPoseName = string.Empty;
    public string[] animNames;
    /// <summary>
    /// Static, so every instance and caller shares the one value.
    /// </summary>
    public static LowGame publicGame = null;
    private static ContentManager currentContentMan = null;
    public static float oldFileVersion = 0;

    public static ContentManager CurrentContentMan
    {
        get
        {
            return GameplayData.currentContentMan;
        }
        set
        {
            GameplayData.currentContentMan = value;
        }
    }
    public string RefPoseName
    {
        get
        {
            return this.refPoseName;
        }
        set
        {
            this.refPoseName = value;
        }
    }
    /// <summary>
    /// Each construction resets the shared static oldFileVersion to 0.1 and then copies it into
    /// this instance, so fileVersion starts at 0.1 and not at the field's initial 0.
    /// </summary>
    public GameplayData()
    {
        oldFileVersion = 0.1f;
        this.fileVersion = oldFileVersion;
    }
    /// <summary>
    /// Writes one line per value: version, reference pose name, name count, then each name. Load
    /// depends on exactly this order.
    /// </summary>
    public void Save(FileStream fs)
    {
        AnimNode.AddTextLine(fs, this.fileVersion.ToString());
        AnimNode.AddTextLine(fs, this.refPoseName);
        // A null list is written as count 0, so it loads back as an empty array, not null.
        if (this.animNames == null)
        {
            AnimNode.AddTextLine(fs, 0.ToString());
        }
        else
        {
            AnimNode.AddTextLine(fs, this.animNames.Length.ToString());
            for (int i = 0; i < this.animNames.Length; i++)
            {
                AnimNode.AddTextLine(fs, this.animNames[i]);
            }
        }
    }
    /// <summary>
    /// Reads in the same order Save writes. The version is read into a local only so that the
    /// reader moves past it before the pose name.
    /// </summary>
    public void Load(ByteArray sr, ContentManager contentMan)
    {
        float version = AnimNode.ReadFloat(sr);
        this.refPoseName = AnimNode.ReadString(sr);
        int length = AnimNode.ReadInt(sr);
        // A count of 0 gives an empty array, and the loop below reads nothing more.
        this.animNames = new string[length];
        for (int i = 0; i < length; i++)
        {
            this.animNames[i] = AnimNode.ReadString(sr);
        }
    }
}
public static class CollHelp
{
    public static float megaNumber = 999999;

    #region Helpers
    /// <summary>
    /// Widens extents in place to cover the point. min must start at or above, and max at or below,
    /// every point gathered, or the starting values stay in the box.
    /// </summary>
    public static void GatherPointExtents(Vector2 point, CollExtents extents)
    {
        extents.max.X = (point.X > extents.max.X) ? point.X : extents.max.X;
        extents.min.X = (point.X < extents.min.X) ? point.X : extents.min.X;
        extents.max.Y = (point.Y > extents.max.Y) ? point.Y : extents.max.Y;
        extents.min.Y = (point.Y < extents.min.Y) ? point.Y : extents.min.Y;
    }
    public static void GatherLineExtents(Vector2 startPos, Vector2 endPos, CollExtents extents)
    {
        GatherPointExtents(startPos, extents);
        GatherPointExtents(endPos, extents);
    }
    /// <summary>
    /// The corners go into this thread's scratch array, which is overwritten on each call. Callers
    /// running at the same time must therefore pass different thread indices.
    /// </summary>
    public static void GatherRectExtents(Vector2 pos, Vector2 halfSize, float angle, CollExtents extents, int threadIndex)
    {
        GetRectPoints(pos, halfSize, angle, ref CollExtents.extentsVecs[threadIndex].vecPts);
        for (int i = 0; i < 4; i++)
        {
            GatherPointExtents(CollExtents.extentsVecs[threadIndex].vecPts[i], extents);
        }
    }
    /// <summary>
    /// Adds two opposite corners of the circle's bounding square. For example, pos (5,5) with rad 2
    /// adds (7,7) and (3,3).
    /// </summary>
    public static void GatherCircleExtents(Vector2 pos, float rad, CollExtents extents)
    {
        Vector2 pt1 = new Vector2(pos.X + rad, pos.Y + rad);
        Vector2 pt2 = new Vector2(pos.X - rad, pos.Y - rad);
        GatherPointExtents(pt1, extents);
        GatherPointExtents(pt2, extents);
    }
    /// <summary>
    /// Parametric test of segment pt1-pt2 against segment pt3-pt4. UA is the fraction along the
    /// first segment and UB the fraction along the second, and both must lie in [0,1]. Example:
    /// (0,0)-(2,0) against (1,-1)-(1,1) gives denom 4, UA 0.5 and UB 0.5, so t is 0.5 and the point
    /// is (1,0). point and t are written only when it returns true.
    /// </summary>
    private static bool LineLineHitInternal(ref Vector2 point, ref float t, Vector2 pt1, Vector2 pt2, Vector2 pt3, Vector2 pt4)
    {
        float a1 = pt2.X - pt1.X;
        float a2 = pt2.Y - pt1.Y;

        float denom = (pt4.Y - pt3.Y) * a1 - (pt4.X - pt3.X) * a2;
        // A zero denominator means the segments are parallel or collinear. No single crossing
        // exists, so it reports a miss.
        if (denom == 0)
        {
            return false;
        }

        float UA = ((pt4.X - pt3.X) * (pt1.Y - pt3.Y) - (pt4.Y - pt3.Y) * (pt1.X - pt3.X)) / denom;
        float UB = (a1 * (pt1.Y - pt3.Y) - a2 * (pt1.X - pt3.X)) / denom;
        if ((UA >= 0) && (UA <= 1) && (UB >= 0) && (UB <= 1))
        {
            t = UA;
            point.X = pt1.X + t * a1;
            point.Y = pt1.Y + t * a2;
            return true;
        }
        return false;
    }
    /// <summary>
    /// Turns edge pt3-pt4 a quarter turn, (x,y) to (y,-x), and flips it to face against the travel
    /// direction pt1 to pt2. Example: travel (0,0) to (2,0), edge (1,-1) to (1,1): diff (0,-1)
    /// rotates to (-1,0). Its dot with (2,0) is -2, so it is kept, pointing back toward the start.
    /// </summary>
    private static Vector2 LineNormal(Vector2 pt1, Vector2 pt2, Vector2 pt3, Vector2 pt4)
    {
        Vector2 diff = pt3 - pt4;
        Vector2 referenceVec = pt2 - pt1;
        diff.Normalize();
        float tempX = -diff.X;
        diff.X = diff.Y;
        diff.Y = tempX;
        float dot;
        Vector2.Dot(ref diff, ref referenceVec, out dot);

        // When the dot is exactly 0 (travel parallel to the edge) no flip is made.
        if (dot > 0)
        {
            diff = Vector2.Negate(diff);
        }
        return diff;
    }
    /// <summary>
    /// collHit.t works as the best fraction found so far. A crossing farther along than that is
    /// ignored and leaves collHit untouched, so running this against several edges with one CollHit
    /// keeps the nearest one.
    /// </summary>
    public static bool LineLineHit(Vector2 pt1, Vector2 pt2, Vector2 pt3, Vector2 pt4, bool fullInfo, CollHit collHit)
    {
        float t = 2; //somewhere far away off the line
        bool retValue = false;
        Vector2 point = Vector2.Zero;

        if (LineLineHitInternal(ref point, ref t, pt1, pt2, pt3, pt4))
        {
            if (t <= collHit.t)
            {
                retValue = true;
                collHit.hit = true;
                collHit.t = t;
                collHit.pos = point;
                collHit.normal = LineNormal(pt1, pt2, pt3, pt4);
            }
        }
        return retValue;
    }
    /// <summary>
    /// Sorts four quad points into the same order GetRectPoints produces. The two with the largest
    /// X form the right pair, with the higher Y first in pts[0]. The other two form the left pair,
    /// with the lower Y in pts[2] and the higher in pts[3]. quadPts needs at least four entries and
    /// pts room for four.
    /// </summary>
    private static void GetQuadPoints(Vector2[] quadPts, Vector2 quadScale, ref Vector2[] pts)
    {
        int rightestIndex = -1;
        float rightestValue = -999999;
        int secondRightestIndex = -1;
        float secondRightestValue = -999999;

        for (int i = 0; i < quadPts.Length; i++)
        {
            // When a new largest X is found, the previous largest becomes the second largest. A
            // point whose X ties the current largest falls through to the second-largest check.
            if (quadPts[i].X > rightestValue)
            {
                if (rightestIndex != -1)
                {
                    secondRightestIndex = rightestIndex;
                    secondRightestValue = rightestValue;
                }
                rightestIndex = i;
                rightestValue = quadPts[i].X;

                continue;
            }
            if (quadPts[i].X > secondRightestValue)
            {
                secondRightestIndex = i;
                secondRightestValue = quadPts[i].X;
            }
        }
        int firstLeftIndex = -1;
        int secondLeftIndex = -1;
        for (int i = 0; i < quadPts.Length; i++)
        {
            // The left pair is simply the first two indices not taken by the right pair, in array
            // order.
            if (i != rightestIndex && i != secondRightestIndex)
            {
                if (firstLeftIndex == -1)
                {
                    firstLeftIndex = i;
                    continue;
                }
                else if (secondLeftIndex == -1)
                {
                    secondLeftIndex = i;
                }
            }
        }
        //make sure that the two rightest points are in clockwise winding order
        if (quadPts[rightestIndex].Y > quadPts[secondRightestIndex].Y)
        {
            pts[0] = quadPts[rightestIndex];
            pts[1] = quadPts[secondRightestIndex];
        }
        else
        {
            pts[0] = quadPts[secondRightestIndex];
            pts[1] = quadPts[rightestIndex];
        }
        //make sure that the two leftest points are in clockwise winding order
        if (quadPts[firstLeftIndex].Y > quadPts[secondLeftIndex].Y)
        {
            pts[3] = quadPts[firstLeftIndex];
            pts[2] = quadPts[secondLeftIndex];
        }
        else
        {
            pts[3] = quadPts[secondLeftIndex];
            pts[2] = quadPts[firstLeftIndex];
        }

        //find the diff vector, if both the right most points on Y have a 
        //smaller value than both left most points
        if (quadPts[rightestIndex].Y < quadPts[firstLeftIndex].Y && quadPts[rightestIndex].Y < quadPts[secondLeftIndex].Y &&
            quadPts[secondRightestIndex].Y < quadPts[firstLeftIndex].Y && quadPts[secondRightestIndex].Y < quadPts[secondLeftIndex].Y)
        {
            Vector3 rightDiff = new Vector3(pts[1].X - pts[0].X, pts[1].Y - pts[0].Y, 0);
            Vector3 topDiff = new Vector3(pts[2].X - pts[1].X, pts[2].Y - pts[1].Y, 0);
            Vector3 cross = Vector3.Cross(rightDiff, topDiff);
            if (cross.Z > 0)
            {
                if (quadPts[rightestIndex].Y < quadPts[secondRightestIndex].Y)
                {
                    pts[0] = quadPts[rightestIndex];
                    pts[1] = quadPts[secondRightestIndex];
                }
                else
                {
                    pts[0] = quadPts[secondRightestIndex];
                    pts[1] = quadPts[rightestIndex];
                }
                if (quadPts[firstLeftIndex].Y < quadPts[secondLeftIndex].Y)
                {
                    pts[3] = quadPts[firstLeftIndex];
                    pts[2] = quadPts[secondLeftIndex];
                }
                else
                {
                    pts[3] = quadPts[secondLeftIndex];
                    pts[2] = quadPts[firstLeftIndex];
                }
            }
        }
    }
    /// <summary>
    /// Builds corners from the half-diagonal length and angles measured with sin for X and cos for
    /// Y. With angle 0 and halfSize (2,1), the corners relative to pos come out (2,1), (2,-1),
    /// (-2,-1), (-2,1). Subtracting the angle from theta applies the standard rotation x cos a - y
    /// sin a, y cos a + x sin a to each corner.
    /// </summary>
    private static void GetRectPoints(Vector2 otherPos, Vector2 otherHalfSize, float otherAngle, ref Vector2[] pts)
    {
        //get all the arcs and lengths we will need
        float radTL = (float)Math.Atan2(otherHalfSize.Y, otherHalfSize.X);
        float radTR = (float)Math.Atan2(otherHalfSize.X, otherHalfSize.Y);
        float theta = radTR - otherAngle; //the angle is subtracted here
        float radLength = otherHalfSize.Length();

        //first pt
        pts[0] = new Vector2(otherPos.X + radLength * (float)Math.Sin(theta), otherPos.Y + radLength * (float)Math.Cos(theta));
        // radTL and radTR add up to a quarter turn. Stepping by twice one, then twice the other,
        // walks around the four corners in turn.
        theta += 2.0f * radTL;

        //second pt
        pts[1] = new Vector2(otherPos.X + radLength * (float)Math.Sin(theta), otherPos.Y + radLength * (float)Math.Cos(theta));
        theta += 2.0f * radTR;

        //third pt
        pts[2] = new Vector2(otherPos.X + radLength * (float)Math.Sin(theta), otherPos.Y + radLength * (float)Math.Cos(theta));
        theta += 2.0f * radTL;

        //fourth pt
        pts[3] = new Vector2(otherPos.X + radLength * (float)Math.Sin(theta), otherPos.Y + radLength * (float)Math.Cos(theta));
    }
    /// <summary>
    /// The corners are computed only when the frame info reports it is not valid. Otherwise the
    /// stored corners are reused, so repeated tests against the same rectangle skip GetRectPoints.
    /// </summary>
    public static bool LineRectHit(Vector2 startPos, Vector2 endPos, Vector2 otherPos, Vector2 otherHalfSize, float otherAngle, CollRectFrameInfo otherRectFrameInfo, bool fullInfo, CollHit collHit)
    {
        if (!otherRectFrameInfo.ValidInfo())
        {
            otherRectFrameInfo.Reset();
            GetRectPoints(otherPos, otherHalfSize, otherAngle, ref otherRectFrameInfo.pts);
        }
        return LineRectHitInternal(startPos, endPos, otherPos, otherHalfSize, otherAngle, ref otherRectFrameInfo.pts, fullInfo, collHit);
    }
    /// <summary>
    /// Uses this thread's vecOtherPts scratch array, which is overwritten on every call.
    /// </summary>
    public static bool LineRectHit(Vector2 startPos, Vector2 endPos, Vector2 otherPos, Vector2 otherHalfSize, float otherAngle, bool fullInfo, CollHit collHit, int threadIndex)
    {
        GetRectPoints(otherPos, otherHalfSize, otherAngle, ref CollExtents.extentsVecs[threadIndex].vecOtherPts);
        return LineRectHitInternal(startPos, endPos, otherPos, otherHalfSize, otherAngle, ref CollExtents.extentsVecs[threadIndex].vecOtherPts, fullInfo, collHit);
    }
    /// <summary>
    /// Tests the segment against each of the four edges in turn. Because collHit.t is updated
    /// inside the loop, a later edge replaces an earlier one only if it is no farther along, and
    /// secondLineIndex ends on the nearest edge. That edge is used for the normal.
    /// </summary>
    private static bool LineRectHitInternal(Vector2 startPos, Vector2 endPos, Vector2 otherPos, Vector2 otherHalfSize, float otherAngle, ref Vector2[] otherVecPts, bool fullInfo, CollHit collHit)
    {
        bool retValue = false;
        Vector2 point = Vector2.Zero;
        int secondLineIndex = -1;
        for (int i = 0; i < 4; i++)
        {
            int secondPt = (i == 3) ? 0 : i + 1;
            float t = 1.0f;
            if (LineLineHitInternal(ref point, ref t, startPos, endPos, otherVecPts[i], otherVecPts[secondPt]))
            {
                if (t <= collHit.t)
                {
                    retValue = true;
                    collHit.t = t;
                    collHit.pos = point;
                    secondLineIndex = i;
                }
            }
        }
        // On a crossing, startInside also notes whether the segment began inside the rectangle.
        if (retValue)
        {
            collHit.hit = true;
            collHit.startInside |= PointRectHitInternal(startPos, otherVecPts);
            int secondLineEndIndex = (secondLineIndex == 3) ? 0 : secondLineIndex + 1;
            collHit.normal = LineNormal(startPos, endPos, otherVecPts[secondLineIndex], otherVecPts[secondLineEndIndex]);
        }
        else
        {
            retValue = PointRectHitInternal(startPos, otherVecPts);
            collHit.startInside |= retValue;
            collHit.allInside |= retValue;
            if (retValue && collHit.t > 0)
            {
                collHit.t = 0;
                collHit.pos = startPos;
            }
            collHit.hit |= retValue;
        }
        return retValue;
    }
    /// <summary>
    /// When fullInfo is false, only the hit flag is set, and t, pos and normal are left untouched.
    /// </summary>
    public static bool LineCircleHit(Vector2 pt1, Vector2 pt2, Vector2 circPoint, float circRad, bool fullInfo, CollHit collHit)
    {
        return LineCircleHitInternal(pt1, pt2, circPoint, circRad, fullInfo, collHit);
    }
    /// <summary>
    /// u is the fraction along the line where the circle centre projects. It is clamped to [0,1] to
    /// find the nearest point on the segment, and a hit needs that point within the radius
    /// (inclusive). Example: pt1 (0,0), pt2 (10,0), centre (5,0), radius 2 gives u 0.5 and distance
    /// 0, so it hits.
    /// </summary>
    private static bool LineCircleHitInternal(Vector2 pt1, Vector2 pt2, Vector2 circPoint, float circRad, bool fullInfo, CollHit collHit)
    {
        Vector2 line = pt2 - pt1;
        Vector2 circDiff = circPoint - pt1;

        float circDiffSquareLength = circDiff.LengthSquared();

        float dot;
        Vector2.Dot(ref circDiff, ref line, out dot);
        // The sign picks which side of the projection the contact lies on. With the centre ahead
        // of pt1 it starts at -1, backing up toward pt1 to the first crossing.
        float enter = (dot > 0) ? -1 : 1;
        float lineLengthSquared;
        Vector2.Dot(ref line, ref line, out lineLengthSquared);
        float u = dot / lineLengthSquared;
        Vector2 projection = pt1 + u * line;
        if (u < 0)
        {
            u = 0;
        }
        if (u > 1.0)
        {
            u = 1;
        }
        Vector2 clampedProjection = pt1 + u * line;
        Vector2 clampedDiff = circPoint - clampedProjection;
        float distSquared;
        Vector2.Dot(ref clampedDiff, ref clampedDiff, out distSquared);

        float reqDistSquared = circRad * circRad;
        bool retValue = (distSquared <= reqDistSquared);
        if (retValue)
        {
            if (fullInfo)
            {
                // The half chord length r sin(acos(d/r)) sets how far the contact lies from the
                // unclamped projection. In the example, d is 0, so lineRad is 2. The contact is
                // (5,0) - 2*(1,0) = (3,0), t is 3/10 = 0.3, and the normal from the centre is
                // (-1,0).
                Vector2 projectionDiff = projection - circPoint;
                float projectionDist = projectionDiff.Length();
                float alpha = (float)Math.Acos(projectionDist / circRad);
                float lineRad = (float)(circRad * Math.Sin(alpha)); //min length to subtract from projection

                Vector2 reference = line;
                line.Normalize();
                // If pt1 is already inside the circle, the sign flips so the contact is the exit
                // point ahead, not a point behind the start.
                if (dot > 0)
                {
                    enter = (Vector2.DistanceSquared(pt1, circPoint) < reqDistSquared) ? -enter : enter;
                }
                Vector2 intersection = line * enter * lineRad + projection;
                Vector2 intersectionDiff = intersection - pt1;
                // t is a ratio of lengths, so it is never negative.
                float t = intersectionDiff.Length() / reference.Length();

                if (t <= collHit.t)
                {
                    //It's inside, according to the calculations, save that down
                    if (circDiffSquareLength < reqDistSquared)
                    {
                        collHit.startInside = true;
                    }
                    collHit.hit = true;
                    collHit.t = t;
                    collHit.pos = intersection;
                    Vector2 normal = Vector2.Subtract(collHit.pos, circPoint);
                    normal.Normalize();
                    collHit.normal = normal;
                }
                else
                {
                    retValue = false;
                }
            }
            else
            {
                collHit.hit = true;
            }
        }
        return retValue;
    }
    /// <summary>
    /// Checks whether all four pts lie inside the convex quad otherPts, using the cross-product
    /// test.
    /// </summary>
    private static bool QuadInsideRect(Vector2[] pts, Vector2[] otherPts)
    {
        for (int i = 0; i < 4; i++)
        {
            if (!PointQuadHitInternal(pts[i], otherPts))
            {
                return false;
            }
        }
        return true;
    }
    /// <summary>
    /// Checks whether all four pts lie inside the rectangle otherPts, using the edge-projection
    /// test.
    /// </summary>
    private static bool RectInsideRect(Vector2[] pts, Vector2[] otherPts)
    {
        for (int i = 0; i < 4; i++)
        {
            if (!PointRectHitInternal(pts[i], otherPts))
            {
                return false;
            }
        }
        return true;
    }
    /// <summary>
    /// When both angles are 0, it takes the cheaper axis-aligned overload below. Otherwise it fills
    /// each rectangle's cached corners if they are not valid and compares the corner sets.
    /// </summary>
    public static bool RectRectHit(Vector2 pos, Vector2 halfSize, float angle, CollRectFrameInfo rectFrameInfo, Vector2 otherPos, Vector2 otherHalfSize, float otherAngle, CollRectFrameInfo otherRectFrameInfo, bool fullInfo, CollHit collHit)
    {
        if (angle == 0 && otherAngle == 0)
        {
            return RectRectHit(pos, halfSize, otherPos, otherHalfSize, fullInfo, collHit);
        }
        if (!rectFrameInfo.ValidInfo())
        {
            rectFrameInfo.Reset();
            GetRectPoints(pos, halfSize, angle, ref rectFrameInfo.pts);
        }
        if (!otherRectFrameInfo.ValidInfo())
        {
            otherRectFrameInfo.Reset();
            GetRectPoints(otherPos, otherHalfSize, otherAngle, ref otherRectFrameInfo.pts);
        }
        return RectRectHitInternal(rectFrameInfo.pts, otherRectFrameInfo.pts, fullInfo, collHit);
    }
    /// <summary>
    /// This rectangle's corners go into per-thread scratch, and the other's are reused from its
    /// frame info when valid.
    /// </summary>
    public static bool RectRectHit(Vector2 pos, Vector2 halfSize, float angle, Vector2 otherPos, Vector2 otherHalfSize, float otherAngle, CollRectFrameInfo otherRectFrameInfo, bool fullInfo, CollHit collHit, int threadIndex)
    {
        if (angle == 0 && otherAngle == 0)
        {
            return RectRectHit(pos, halfSize, otherPos, otherHalfSize, fullInfo, collHit);
        }
        GetRectPoints(pos, halfSize, angle, ref CollExtents.extentsVecs[threadIndex].vecPts);
        if (!otherRectFrameInfo.ValidInfo())
        {
            otherRectFrameInfo.Reset();
            GetRectPoints(otherPos, otherHalfSize, otherAngle, ref otherRectFrameInfo.pts);
        }
        return RectRectHitInternal(CollExtents.extentsVecs[threadIndex].vecPts, otherRectFrameInfo.pts, fullInfo, collHit);
    }
    /// <summary>
    /// Both corner sets go into this thread's scratch arrays, so nothing is cached between calls.
    /// </summary>
    public static bool RectRectHit(Vector2 pos, Vector2 halfSize, float angle, Vector2 otherPos, Vector2 otherHalfSize, float otherAngle, bool fullInfo, CollHit collHit, int threadIndex)
    {
        if (angle == 0 && otherAngle == 0)
        {
            return RectRectHit(pos, halfSize, otherPos, otherHalfSize, fullInfo, collHit);
        }
        GetRectPoints(pos, halfSize, angle, ref CollExtents.extentsVecs[threadIndex].vecPts);
        GetRectPoints(otherPos, otherHalfSize, otherAngle, ref CollExtents.extentsVecs[threadIndex].vecOtherPts);
        return RectRectHitInternal(CollExtents.extentsVecs[threadIndex].vecPts, CollExtents.extentsVecs[threadIndex].vecOtherPts, fullInfo, collHit);
    }
    public static bool QuadRectHit(Vector2[] quadPts, Vector2 quadScale, Vector2 otherPos, Vector2 otherHalfSize, float otherAngle, bool fullInfo, CollHit collHit, int threadIndex)
    {
        GetRectPoints(otherPos, otherHalfSize, otherAngle, ref CollExtents.extentsVecs[threadIndex].vecOtherPts);
        return QuadRectHitInternal(CollExtents.extentsVecs[threadIndex].vecPts, CollExtents.extentsVecs[threadIndex].vecOtherPts, fullInfo, collHit);
    }
    /// <summary>
    /// Compares every edge of the first rectangle with every edge of the second and returns at the
    /// first crossing found, not the nearest. collHit.pos is written through ref by the crossing
    /// test, and t is the fraction along the first rectangle's edge. No normal is set.
    /// </summary>
    private static bool RectRectHitInternal(Vector2[] vecPtsIn, Vector2[] vecOtherPtsIn, bool fullInfo, CollHit collHit)
    {
        for (int i = 0; i < 4; i++)
        {
            int secondPt = (i == 3) ? 0 : i + 1;
            int vecOtherIndex = 0;
            int endOtherVecIndex;
            float t;
            for (; vecOtherIndex < 4; vecOtherIndex++)
            {
                endOtherVecIndex = (vecOtherIndex == 3) ? 0 : vecOtherIndex + 1;
                t = 1.0f;
                if (LineLineHitInternal(ref collHit.pos, ref t, vecPtsIn[i], vecPtsIn[secondPt], vecOtherPtsIn[vecOtherIndex], vecOtherPtsIn[endOtherVecIndex]))
                {
                    collHit.t = t;
                    collHit.hit = true;
                    return true;
                }
            }
        } 
        // With no edge crossing, the rectangles can still overlap if one lies wholly inside the
        // other, so containment is checked both ways. The check is skipped when collHit already
        // records a hit.
        bool retValue = false;
        if (!collHit.hit)
        {
            retValue |= RectInsideRect(vecPtsIn, vecOtherPtsIn);
            if (retValue)
            {
                collHit.hit = true;
                return retValue;
            }
            retValue |= RectInsideRect(vecOtherPtsIn, vecPtsIn);
            if (retValue)
            {
                collHit.hit = true;
                return retValue;
            }
        }
        return retValue;
    }
    /// <summary>
    /// Same edge loop as RectRectHitInternal. The containment checks differ: the first corner set
    /// is tested inside the second with the projection test, and the second inside the first with
    /// the cross-product test used for quads.
    /// </summary>
    private static bool QuadRectHitInternal(Vector2[] vecPtsIn, Vector2[] vecOtherPtsIn, bool fullInfo, CollHit collHit)
    {
        for (int i = 0; i < 4; i++)
        {
            int secondPt = (i == 3) ? 0 : i + 1;
            int vecOtherIndex = 0;
            int endOtherVecIndex;
            float t;
            for (; vecOtherIndex < 4; vecOtherIndex++)
            {
                endOtherVecIndex = (vecOtherIndex == 3) ? 0 : vecOtherIndex + 1;
                t = 1.0f;
                if (LineLineHitInternal(ref collHit.pos, ref t, vecPtsIn[i], vecPtsIn[secondPt], vecOtherPtsIn[vecOtherIndex], vecOtherPtsIn[endOtherVecIndex]))
                {
                    collHit.t = t;
                    collHit.hit = true;
                    return true;
                }
            }
        }
        bool retValue = false;
        if (!collHit.hit)
        {
            retValue |= RectInsideRect(vecPtsIn, vecOtherPtsIn);
            if (retValue)
            {
                collHit.hit = true;
                return retValue;
            }
            retValue |= QuadInsideRect(vecOtherPtsIn, vecPtsIn); ;
            if (retValue)
            {
                collHit.hit = true;
                return retValue;
            }
        }
        return retValue;
    }
    /// <summary>
    /// Interval test on both axes. Edges that only touch still count as a hit, since the test uses
    /// strict comparisons for separation. Example: pos (0,0) and other (2,0), both with half size
    /// (1,1), touch at X 1 and hit. Only collHit.hit is set.
    /// </summary>
    public static bool RectRectHit(Vector2 pos, Vector2 halfSize, Vector2 otherPos, Vector2 otherHalfSize, bool fullInfo, CollHit collHit)
    {
        // Mirrored joints give negative half sizes.
        halfSize = new Vector2(Math.Abs(halfSize.X), Math.Abs(halfSize.Y));
        otherHalfSize = new Vector2(Math.Abs(otherHalfSize.X), Math.Abs(otherHalfSize.Y));
        Vector2 otherMin = new Vector2(-otherHalfSize.X + otherPos.X, -otherHalfSize.Y + otherPos.Y);
        Vector2 thisMin = new Vector2(-halfSize.X + pos.X, -halfSize.Y + pos.Y);
        Vector2 otherMax = new Vector2(otherHalfSize.X + otherPos.X, otherHalfSize.Y + otherPos.Y);
        Vector2 thisMax = new Vector2(halfSize.X + pos.X, halfSize.Y + pos.Y);
        if (otherMax.X < thisMin.X || otherMin.X > thisMax.X || otherMax.Y < thisMin.Y || otherMin.Y > thisMax.Y)
        {
            return false;
        }
        collHit.hit = true;
        return true;
    }
    public static bool RectCircleHit(Vector2 pos, Vector2 halfSize, float angle, Vector2 otherPos, float otherRad, bool fullInfo, CollHit collHit, int threadIndex)
    {
        GetRectPoints(pos, halfSize, angle, ref CollExtents.extentsVecs[threadIndex].vecPts);
        return RectCircleHitInternal(pos, halfSize, angle, CollExtents.extentsVecs[threadIndex].vecPts, otherPos, otherRad, fullInfo, collHit);
    }
    public static bool RectCircleHit(Vector2 pos, Vector2 halfSize, float angle, CollRectFrameInfo rectFrameInfo, Vector2 otherPos, float otherRad, bool fullInfo, CollHit collHit)
    {
        if (!rectFrameInfo.ValidInfo())
        {
            rectFrameInfo.Reset();
            GetRectPoints(pos, halfSize, angle, ref rectFrameInfo.pts);
        }
        return RectCircleHitInternal(pos, halfSize, angle, rectFrameInfo.pts, otherPos, otherRad, fullInfo, collHit);
    }
    /// <summary>
    /// Tests each edge against the circle and stops at the first edge that hits. A circle lying
    /// wholly inside the rectangle touches no edge, so the centre-inside check below is still
    /// needed.
    /// </summary>
    public static bool RectCircleHitInternal(Vector2 pos, Vector2 halfSize, float angle, Vector2[] vecPtsIn, Vector2 otherPos, float otherRad, bool fullInfo, CollHit collHit)
    {
        bool retValue = false;
        for (int i = 0; i < 4; i++)
        {
            int j = (i == 3) ? 0 : i + 1;
            if (LineCircleHitInternal(vecPtsIn[i], vecPtsIn[j], otherPos, otherRad, fullInfo, collHit))
            {
                collHit.hit = true;
                retValue = true;
                break;
            }
        }
        // With fullInfo, the allInside and allOutside flags are set here. The rule depends on
        // whether the centre is inside the rectangle; if it is not, the rule depends on whether
        // any corner lies in the circle. Any such corner also counts as a hit.
        if (fullInfo || !collHit.hit)
        {
            bool collOther = PointRectHitInternal(otherPos, vecPtsIn);
            if (fullInfo)
            {
                if (collOther)
                {
                    // Compares the squared half-size length, which is half the diagonal squared,
                    // with the squared radius.
                    if (halfSize.LengthSquared() < otherRad * otherRad)
                    {
                        collHit.allInside = true;
                    }
                    collHit.allOutside = !collHit.allInside;
                }
                else
                {
                    for (int i = 0; i < 4; i++)
                    {
                        collOther |= PointHitCircle(vecPtsIn[i], otherPos, otherRad);
                    }
                    collHit.allOutside = collOther;
                    collHit.allInside = !collHit.allOutside;
                }
            }
            collHit.hit |= collOther;
            retValue |= collOther;
        }
        return retValue;
    }
    /// <summary>
    /// Overlap needs the centre distance to be strictly below the sum of the radii, so circles that
    /// only touch do not hit.
    /// </summary>
    public static bool CircleCircleHit(Vector2 pos, float rad, Vector2 otherPos, float otherRad, bool fullInfo, CollHit collHit)
    {
        Vector2 between = pos - otherPos;
        float betweenMag = between.Length();
        if (betweenMag < rad + otherRad)
        {
            // allInside means this circle lies wholly within the other. For example, radius 1 at
            // distance 0.5 inside radius 3 gives 1.5 < 3. allOutside means the other lies wholly
            // within this one. A partial overlap leaves both flags as they were.
            if (fullInfo)
            {
                if (betweenMag + rad < otherRad)
                {
                    collHit.allInside = true;
                    collHit.allOutside = !collHit.allInside;
                }
                else if (betweenMag + otherRad < rad)
                {
                    collHit.allOutside = true;
                    collHit.allInside = !collHit.allOutside;
                }
            }
            collHit.hit = true;
            return true;
        }
        return false;
    }
    /// <summary>
    /// Axis-aligned point test with inclusive bounds, so a point on an edge counts as inside.
    /// </summary>
    private static bool PointRectHit(Vector2 point, Vector2 pos, Vector2 halfSize, CollHit collHit)
    {
        if (point.X >= -halfSize.X + pos.X && point.X <= halfSize.X + pos.X &&
            point.Y >= -halfSize.Y + pos.Y && point.Y <= halfSize.Y + pos.Y)
        {
            collHit.hit = true;
            return true;
        }
        return false;
    }
    public static bool PointRectHit(Vector2 point, Vector2 pos, Vector2 halfSize, float rectAngle, CollHit collHit, int threadIndex)
    {
        GetRectPoints(pos, halfSize, rectAngle, ref CollExtents.extentsVecs[threadIndex].vecPts);
        if (PointRectHitInternal(point, CollExtents.extentsVecs[threadIndex].vecPts))
        {
            collHit.hit = true;
            return true;
        }
        return false;
    }
    public static bool PointRectHit(Vector2 point, Vector2 pos, CollRectFrameInfo rectFrameInfo, Vector2 halfSize, float rectAngle, CollHit collHit)
    {
        if (!rectFrameInfo.ValidInfo())
        {
            rectFrameInfo.Reset();
            GetRectPoints(pos, halfSize, rectAngle, ref rectFrameInfo.pts);
        }
        if (PointRectHitInternal(point, rectFrameInfo.pts))
        {
            collHit.hit = true;
            return true;
        }
        return false;
    }
    /// <summary>
    /// Inclusive: a point exactly on the circle counts as a hit.
    /// </summary>
    public static bool PointHitCircle(Vector2 testPoint, Vector2 circPoint, float rad)
    {
        return (testPoint - circPoint).LengthSquared() <= rad * rad;
    }
    /// <summary>
    /// A point is outside when it lies to the left of any edge, meaning the cross product has
    /// positive Z. With corners in GetRectPoints order, interior points give negative Z. For (0,0)
    /// against the edge (2,1) to (2,-1), Z is -4. Points on an edge (Z 0) count as inside, and all
    /// four edges are checked without an early exit.
    /// </summary>
    private static bool PointQuadHitInternal(Vector2 testPoint, Vector2[] pts)
    {
        bool testInside = true;
        for (int i = 0; i < 4; i++)
        {
            int secondPt = (i == 3) ? 0 : i + 1;
            Vector2 diff;
            Vector2 boxDiff;
            Vector2.Subtract(ref pts[secondPt], ref pts[i], out diff);
            Vector2.Subtract(ref testPoint, ref pts[i], out boxDiff);
            Vector3 diffVec = new Vector3(diff.X, diff.Y, 0);
            Vector3 boxDiffVec = new Vector3(boxDiff.X, boxDiff.Y, 0);
            if (Vector3.Cross(diffVec, boxDiffVec).Z > 0)
            {
                testInside = false;
            }
        }
        return testInside;
    }
    /// <summary>
    /// Projects the point onto each edge from that edge's start. In a rectangle, opposite edges run
    /// in opposite directions, so positive projections on all four place the point strictly between
    /// both pairs. A point on the boundary gives a projection of 0 and counts as outside.
    /// </summary>
    private static bool PointRectHitInternal(Vector2 testPoint, Vector2[] pts)
    {
        bool testInside = true;
        for (int i = 0; i < 4; i++)
        {
            int secondPt = (i == 3) ? 0 : i + 1;
            Vector2 diff;
            Vector2 boxDiff;
            Vector2.Subtract(ref pts[secondPt], ref pts[i], out diff);
            Vector2.Subtract(ref testPoint, ref pts[i], out boxDiff);
            float dot;
            Vector2.Dot(ref diff, ref boxDiff, out dot);
            if (dot <= 0)
            {
                testInside = false;
                return testInside;
            }
        }
        return testInside;
    }
    #endregion
}
/// <summary>
/// A byte buffer together with position and count fields.
/// </summary>
public class ByteArray
{
    public byte[] array;
    public long maxBytes = 1 << 20;
    public long arrayIndex = 0;
    public long arrayCount = 0;
    public int arrayGroupEnd = 0;
    /// <summary>
    /// Allocates newMax bytes and records that capacity in maxBytes, replacing the field's initial
    /// 1 &lt;&lt; 20 (1048576).
    /// </summary>
    public ByteArray(int newMax)
    {
        this.array = new byte[newMax];
        this.maxBytes = newMax;
        this.arrayCount = 0;
    }
}
