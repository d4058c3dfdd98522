/*
 * Moves and zooms a 2D camera once per frame from points of interest. Each frame a caller runs
 * PrepView, then ConsiderForView for each point or a LockView method to pin the camera, may set
 * one-frame overrides such as SetZoomBase or SetFastFollow, and then PostUpdate, which runs
 * FinalizeView and then ShakeUpdate. FinalizeView centres on the bounding box of the points, eases
 * zoom toward a clamped goal, eases pos toward that centre plus a vertical offset, and clears the
 * overrides. Positions are stored negated.
 */
using System;
using System.Linq;
using Microsoft.Xna.Framework;
using System.Diagnostics;

public class CamInfo
{
    public static CamInfo thisCamInfo = null;
    /// <summary>
    /// Caps the points ConsiderForView stores per frame; a further point trips its ASSERT, which
    /// throws.
    /// </summary>
    private static int maxConsiderPoints = 20; // max amount of points allocated for considering
    private bool[] consideredSpecial = new bool[maxConsiderPoints]; // parallel array to consideredViewPos
    private Vector2[] consideredViewPos = new Vector2[maxConsiderPoints]; // array of points considered for view
    private Vector2[] scratchViewPos = new Vector2[maxConsiderPoints]; // array of points considered for view
    /// <summary>
    /// Caps on how far pos may sit from the goal before FinalizeView pulls it in; all three presets
    /// are 60.
    /// </summary>
    private static float maxMoveSpeedFast = 60.0f;
    private static float maxMoveSpeedMedium = 60.0f;
    private static float maxMoveSpeedSlow = 60.0f;
    private float maxMoveSpeed = maxMoveSpeedSlow;

    /// <summary>
    /// Being static, it is shared by every instance; Reset on any of them zeroes it, and Pos
    /// divides it by zoom.
    /// </summary>
    public static Vector2 lookPos = Vector2.Zero; // Offset from player obj within dual camera mode
    public Vector2 shakePos = Vector2.Zero; // Offset from position caused by shaking
    public Vector2 shakeVel = Vector2.Zero; // Speed of shaking movement
    private float oldShakeDist = 0.0f; // To determine goal within that frame for stepping

    public static float shakeSizeMult = 1.0f;
    public static float shakeSpeedMult = 1.0f;
    /// <summary>
    /// shakeDist is the radius the shake may reach; it shrinks by shakeDistChange per step while
    /// shakeTime counts down the remaining duration.
    /// </summary>
    public float shakeSpeed = 0.0f;
    public float shakeDist = 0.0f;
    public float shakeDistChange = 0.0f;
    public float shakeTime = 0.0f;
    public bool isShaking = false;

    private float maxViewDist;
    private float updateModifier = 1.0f;
    private Vector2 consideredViewPosAvg;
    private int consideredPosNum;
    /// <summary>
    /// Screen positions are level positions divided by zoom, so a smaller zoom value magnifies; the
    /// minimums below bound how far FinalizeView lets the goal zoom in.
    /// </summary>
    public static float zoomMin = 0.001f;
    public static float gameZoomMin = 0.001f;
    public static float gameZoomMinDebug = 0.15f;
    public static float gameZoomMaxDebug = 1.0f;
    public static float singlePlayerZoomMin = 0.36f;
    public static float coopZoomMin = 0.485f;
    /// <summary>
    /// Per-level floor on goal zoom, set by the Init methods or ForceZoomMin; it persists across
    /// frames.
    /// </summary>
    public float levelZoomMin = CamInfo.singlePlayerZoomMin;
    public float zoomMult = 0.004f; // proportion of zoom to movement outside view boundary
    private Vector2 viewPos, pos, oldPos;
    /// <summary>
    /// Default goal zoom; FinalizeView restores zoomBase to it at the end of every call, so
    /// SetZoomBase lasts one frame.
    /// </summary>
    public static float gameZoomBase = 1.5f;
    public static float gameStartZoom = 0.8f;
    private float zoomBase = gameZoomBase;
    public static float defaultZoomViewMult = 0.016f;
    private float zoomViewMult = defaultZoomViewMult; // movement beyond boundary in proportion to zoom
    /// <summary>
    /// Fractions of the remaining zoom gap closed per frame, scaled by zoomSpeedMod;
    /// lerpSpeedStatic also caps each zoom-in step.
    /// </summary>
    public static float zoomInViewLerp = 0.05f;
    public static float zoomOutViewLerp = 0.05f;
    public static float lerpSpeedStatic = 0.05f;
    /// <summary>
    /// Fractions of the gap to the goal that pos closes per frame; bigChangeFollow of -50 sends any
    /// change over 50 in goal distance to the fast rate.
    /// </summary>
    private static float followTowardsSlowLerp = 0.13f;
    private static float followTowardsFastLerp = 0.18f;
    private static float followTowardsSuperFastLerp = 0.6f;
    private static float followAwayLerp = 0.13f;
    private static float bigChangeFollow = -50.0f;
    /// <summary>
    /// Vertical lift of the goal above the view centre, divided by zoom. When special points span
    /// 500 to 800 in Y it shrinks linearly, e.g. a span of 650 gives 200 * (1 - 150/300) = 100.
    /// </summary>
    public static float yOffsetStandard = 200.0f;
    private static float yOffsetDistStart = 500.0f;
    private static float yOffsetDistEnd = 800.0f;
    private static float yOffsetDistDiff = yOffsetDistEnd - yOffsetDistStart;
    private float zoomSpeedMod = 1.0f;
    private float yOffset = yOffsetStandard;
    private bool yOffsetOverride = false;
    private bool fastFollowOverride = false;
    private bool superFastFollowOverride = false;
    /// <summary>
    /// Rotates the y offset before it is added to the goal; it persists until changed.
    /// </summary>
    private float offsetAngle = 0.0f;

    public Vector2 ViewPos
    {
        get { return viewPos; }
        set { viewPos = value; }
    }
    private bool firstGameZoom = true;
    public Vector2 Pos
    {
        // pos holds the negated focus point; shake and the zoom-scaled lookPos are added only on
        // read, so the setter stores the raw value.
        get { return pos + shakePos + CamInfo.lookPos / zoom; }
        set { pos = value; }
    }

    public Vector2 OldPos
    {
        get { return oldPos; }
        set { oldPos = value; }
    }

    private float zoom;
    public float Zoom
    {
        get { return zoom; }
        set { zoom = value; }
    }

    public float UpdateModifier
    {
        get { return updateModifier; }
        set { updateModifier = value; }
    }

    public float ZoomSpeedMod
    {
        get { return zoomSpeedMod; }
        set { zoomSpeedMod = value; }
    }

    public bool FirstGameZoom
    {
        get { return firstGameZoom; }
        set { firstGameZoom = value; }
    }

    private float gameZoom = gameZoomBase;
    public float GameZoom
    {
        get { return gameZoom; }
        set { gameZoom = value; }
    }

    private bool gameZoomLocked = false;
    private bool viewLocked = false;
    private bool viewLockedX = false;
    private bool viewLockedY = false;

    // Constructor
    public CamInfo()
    {
        Reset();

        thisCamInfo = this;
    }

    public void InitSinglePlayerZoomMin()
    {
        levelZoomMin = CamInfo.singlePlayerZoomMin;
    }
    public void InitCoopZoomMin()
    {
        levelZoomMin = CamInfo.coopZoomMin;
    }
    public void ForceZoomMin(float forceZoom)
    {
        levelZoomMin = forceZoom;
    }

    public void SetZoomViewMultiplier(float newZoomViewMult)
    {
        zoomViewMult = newZoomViewMult;
    }

    public void ResetZoomViewMultiplier()
    {
        zoomViewMult = defaultZoomViewMult;
    }

    public void ResetZoom()
    {
        GameZoom = CamInfo.gameZoomBase;
        Zoom = gameZoom;
    }

    public Vector2 ScreenPos(Vector2 levelPos)
    {
        return levelPos / zoom - Pos;
    }

    /// <summary>
    /// The locked value is the goal before the minimum clamps in FinalizeView, so a value under
    /// levelZoomMin still yields levelZoomMin after the first frame.
    /// </summary>
    public void LockGameZoom(float newZoom)
    {
        GameZoom = newZoom;
        gameZoomLocked = true;
    }

    public void UnlockGameZoom()
    {
        gameZoomLocked = false;
    }

    public void ShakeStartSimple(Random rand, float newSpeed, float newDist, float newShakeTime)
    {
        Vector2 newDir = 2.0f * new Vector2((float)rand.NextDouble(), (float)rand.NextDouble()) - Vector2.One;
        newDir.Normalize();
        ShakeStart(newDir, newSpeed, newDist, newShakeTime);
    }

    public void ShakeStart(Vector2 newDir, float newSpeed, float newDist, float newShakeTime)
    {
        // Only a stronger shake replaces the current one, so a weak shake cannot cut a strong one
        // short; after a shake ends shakeDist is 0 and any positive distance starts a new one.
        if (newDist > shakeDist)
        {
            shakeTime = newShakeTime;
            shakeDist = newDist;
            // The radius shrinks linearly to zero over the shake time, e.g. distance 20 over time
            // 10 falls by 2 per unit of step.
            shakeDistChange = -newDist / newShakeTime;
            shakeSpeed = newSpeed;
            shakeVel = newSpeed * newDir;
            isShaking = true;
            oldShakeDist = 0.0f;
        }
    }

    /// <summary>
    /// Moves shakePos along shakeVel; once it passes the shrinking radius it is put back on the
    /// circle and sent toward the centre at shakeSpeed, giving a decaying back-and-forth. When
    /// shakeTime runs out the offset is cleared.
    /// </summary>
    private void ShakeUpdate(FrameTime frameTime)
    {
        if (isShaking)
        {
            float step = frameTime.GetStepHeroMod();
            shakeTime -= step;
            if (shakeTime > 0.0f)
            {
                shakePos += shakeVel * step;
                shakeDist += shakeDistChange * step;
                float sp = shakePos.Length();
                if (sp > shakeDist) // Clamp and bounce
                {
                    Vector2 spNorm = shakePos;
                    spNorm.Normalize();
                    shakePos = shakeDist * spNorm;
                    shakeVel = -shakeSpeed * spNorm;
                }
                oldShakeDist = sp;
            }
            else
            {
                shakeDist = 0.0f;
                shakePos = Vector2.Zero;
                isShaking = false;
            }
        }
    }

    public void Reset()
    {
        // Clears position, shake and zoom but not gameZoom, the zoom minimums or the follow
        // settings; lookPos is static, so this zeroes it for every instance.
        pos = Vector2.Zero;
        oldPos = pos;
        shakeDist = 0.0f;
        shakePos = Vector2.Zero;
        lookPos = Vector2.Zero;
        isShaking = false;
        zoom = 1.0f;
        zoomViewMult = defaultZoomViewMult;
    }

    public void Save(System.IO.FileStream fs)
    {
        AnimNode.AddTextLine(fs, pos.X.ToString());
        AnimNode.AddTextLine(fs, pos.Y.ToString());
        AnimNode.AddTextLine(fs, Zoom.ToString());
    }

    public void Load(ByteArray sr, bool keepValues)
    {
        // All three values are read even when keepValues is false so the stream moves past them.
        float posX = AnimNode.ReadFloat(sr);
        float posY = AnimNode.ReadFloat(sr);
        if (keepValues)
            Pos = new Vector2(posX, posY);
        float zoomGet = AnimNode.ReadFloat(sr);
        if (keepValues)
            Zoom = zoomGet;
    }

    public void PrepView()
    {
        // Must run at the start of a frame, before any ConsiderForView or LockView call, so the
        // point count and locks from the last frame are cleared.
        consideredPosNum = 0;
        maxViewDist = 0.0f;
        viewLocked = false;
        viewLockedX = false;
        viewLockedY = false;
    }

    public void LockView(Vector2 newPos)
    {
        // Writes the negated position to pos and oldPos; viewLocked then makes ConsiderForView
        // ignore points and FinalizeView keep pos fixed while still easing zoom.
        pos = -newPos;
        oldPos = pos;
        viewLocked = true;
        ASSERT(!float.IsNaN(pos.X) || !float.IsNaN(pos.Y), "LockView pos is NaN");
    }

    public void LockViewX(float newPosX)
    {
        // Only X is pinned: FinalizeView still gathers points but builds the goal with pos.X, and
        // unlike LockView it still runs the follow step.
        pos.X = -newPosX;
        oldPos = pos;
        viewLockedX = true;
        ASSERT(!float.IsNaN(pos.X) || !float.IsNaN(pos.Y), "LockViewX pos is NaN");
    }

    public void LockViewY(float newPosY)
    {
        pos.Y = -newPosY;
        oldPos = pos;
        viewLockedY = true;
        ASSERT(!float.IsNaN(pos.Y) || !float.IsNaN(pos.Y), "LockViewY pos is NaN");
    }


    public void ConsiderForView(Vector2 checkPos, bool special)
    {
        if (!viewLocked)
        {
            // Points are stored negated, matching pos; the first one only starts the sum, while
            // later ones update viewPos to the running average.
            if (consideredPosNum == 0)
            {
                consideredSpecial[consideredPosNum] = special;
                consideredViewPos[consideredPosNum] = -checkPos;
                consideredViewPosAvg = -checkPos;
                ASSERT(!float.IsNaN(consideredViewPosAvg.X) || !float.IsNaN(consideredViewPosAvg.Y), "1. consideredViewPosAvg is NaN");
                consideredPosNum++;
            }
            else
            {
                ASSERT(consideredPosNum < consideredViewPos.Length, "Too many consider points");
                if (consideredPosNum < consideredViewPos.Length) // Avoid crashing out
                {
                    consideredSpecial[consideredPosNum] = special;
                    consideredViewPos[consideredPosNum] = -checkPos;
                    consideredViewPosAvg += -checkPos;
                    ASSERT(!float.IsNaN(consideredViewPosAvg.X) || !float.IsNaN(consideredViewPosAvg.Y), "2. consideredViewPosAvg is NaN");
                    consideredPosNum++;

                    viewPos = consideredViewPosAvg / consideredPosNum;

                    float dist = Vector2.Distance(-checkPos, viewPos);
                    if (dist > maxViewDist)
                    {
                        maxViewDist = dist;
                    }
                }
            }
        }
    }

    public void ASSERT(bool condition, string message)
    {
        if (!condition)
        {
            StackTrace st = new StackTrace(true);
            string exceptionMsg = message + "\nStack: " + st.GetFrame(1).ToString();

            System.Console.WriteLine(exceptionMsg);
            LowGame.SaveToErrorFile(exceptionMsg);
            // In case we somehow made it into the try of LowGame.Update
            throw new Exception(exceptionMsg);
        }
    }

    private void MaxViewFind()
    {
        // Needs at least one stored point. The view centre becomes the middle of the points'
        // bounding box rather than their average, e.g. X values -100, 0 and 300 give 100 instead
        // of 66.7.
        float minX = consideredViewPos[0].X;
        float maxX = consideredViewPos[0].X;
        float minY = consideredViewPos[0].Y;
        float maxY = consideredViewPos[0].Y;

        for (int i = 1; i < consideredPosNum; i++)
        {
            if (minX > consideredViewPos[i].X)
            {
                minX = consideredViewPos[i].X;
            }
            if (maxX < consideredViewPos[i].X)
            {
                maxX = consideredViewPos[i].X;
            }
            if (minY > consideredViewPos[i].Y)
            {
                minY = consideredViewPos[i].Y;
            }
            if (maxY < consideredViewPos[i].Y)
            {
                maxY = consideredViewPos[i].Y;
            }
        }

        consideredViewPosAvg.X = 0.5f * (maxX + minX);
        consideredViewPosAvg.Y = 0.5f * (maxY + minY);

        // Only points marked special set the vertical spread; with none or one, yDelta is 0 and
        // yOffset keeps its standard value.
        if (yOffsetOverride == false)
        {
            float minSpecialY = 0.0f;
            float maxSpecialY = 0.0f;
            bool first = false;
            for (int i = 0; i < consideredPosNum; i++)
            {
                if (consideredSpecial[i])
                {
                    if (first)
                    {
                        if (minSpecialY > consideredViewPos[i].Y)
                        {
                            minSpecialY = consideredViewPos[i].Y;
                        }
                        if (maxSpecialY < consideredViewPos[i].Y)
                        {
                            maxSpecialY = consideredViewPos[i].Y;
                        }
                    }
                    else
                    {
                        first = true;
                        minSpecialY = consideredViewPos[i].Y;
                        maxSpecialY = consideredViewPos[i].Y;
                    }
                }
            }

            float yDelta = Math.Abs(maxSpecialY - minSpecialY);

            // Spreads above 800 return to the standard offset; at or below 500 yOffset is left as
            // it was.
            if (yDelta > yOffsetDistEnd)
            {
                yOffset = yOffsetStandard;
            }
            else if (yDelta > yOffsetDistStart)
            {
                yOffset = yOffsetStandard * (1.0f - ((yDelta - yOffsetDistStart) / yOffsetDistDiff));
            }
        }
    }

    private void FinalizeView(FrameTime frameTime)
    {
        // With no points and no full lock, nothing moves, but the one-frame overrides below are
        // still cleared.
        if (consideredPosNum > 0 || viewLocked)
        {
            ASSERT(!float.IsNaN(consideredViewPosAvg.X) || !float.IsNaN(consideredViewPosAvg.Y), "3. consideredViewPosAvg is NaN");

            // Check for locked view and do max view find in case of nonlocked view
            if (viewLockedX)
            {
                MaxViewFind();
                viewPos = new Vector2(pos.X, consideredViewPosAvg.Y);
            }
            else if (viewLockedY)
            {
                MaxViewFind();
                viewPos = new Vector2(consideredViewPosAvg.X, pos.Y);
            }
            else if (!viewLocked)
            {
                MaxViewFind();
                viewPos = consideredViewPosAvg;
            }

            // While paused the goal centre above is still updated, but zoom and pos stay put and
            // firstGameZoom is kept for the next unpaused frame.
            if (!frameTime.Paused)
            {
                // The goal zoom is the locked gameZoom, else this frame's zoomBase, raised to at
                // least the global minimum and then to at least the level minimum.
                float baseZoom = gameZoomLocked ? gameZoom : zoomBase;
                float goalZoom = baseZoom;

                if (goalZoom < CamInfo.gameZoomMin)
                {
                    goalZoom = CamInfo.gameZoomMin;
                }

                if (goalZoom < levelZoomMin)
                {
                    goalZoom = levelZoomMin;
                }

                // Zooming in is rate-limited to lerpSpeedStatic per step. E.g. zoom 1.5, goal 0.36
                // and a lerp of 0.05 give 1.443, a step of 0.057, so zoom becomes 1.45 instead.
                if (goalZoom < zoom) // zoomiing in
                {
                    float newZoom = MathHelper.Lerp(zoom, goalZoom, zoomSpeedMod * zoomInViewLerp);
                    float zoomDiff = newZoom - zoom;
                    if (Math.Abs(zoomDiff) > CamInfo.lerpSpeedStatic)
                    {
                        if (zoomDiff > 0.0f)
                        {
                            zoom += CamInfo.lerpSpeedStatic;
                        }
                        else
                        {
                            zoom -= CamInfo.lerpSpeedStatic;
                        }
                    }
                    else
                    {
                        zoom = newZoom;
                    }
                }
                else // zooming out or level not set
                {
                    zoom = MathHelper.Lerp(zoom, goalZoom, zoomSpeedMod * zoomOutViewLerp);
                }

                // On the first unpaused frame, zoom jumps straight to that goal, skipping the lerp
                // and ignoring the minimums.
                if (firstGameZoom)
                {
                    firstGameZoom = false;
                    zoom = baseZoom;
                }

                if (!viewLocked)
                {
                    // The goal is the view centre shifted by yOffset divided by zoom and rotated
                    // by offsetAngle, so the lift shrinks in level terms as zoom grows.
                    Vector2 camViewPos = new Vector2(0.0f, -yOffset / zoom);
                    camViewPos = MathHelp.RotateVector(camViewPos, offsetAngle);
                    camViewPos += viewPos;

                    // distDelta compares the goal's distance from the current pos with its
                    // distance from oldPos, the pos stored on the previous pass; positive means
                    // pos is now farther from this goal.
                    float oldDist = Vector2.Distance(oldPos, camViewPos);
                    float newDist = Vector2.Distance(pos, camViewPos);
                    oldPos = pos;
                    float distDelta = (newDist - oldDist); // positive -> away, negative -> towards

                    Vector2 posDist = pos - camViewPos;
                    float maxMoveSpeedDist = posDist.Length();

                    // When pos is more than maxMoveSpeed from the goal it is first pulled a tenth
                    // of the way toward the point at that distance, before the follow lerp.
                    if (maxMoveSpeedDist > maxMoveSpeed)
                    {
                        Vector2 newPosDist = posDist;
                        newPosDist.Normalize();
                        newPosDist = maxMoveSpeed * newPosDist;
                        Vector2 intermediateGoal = camViewPos + newPosDist;
                        pos = Vector2.Lerp(pos, intermediateGoal, 0.1f);
                    }

                    Vector2 newCamPos = Vector2.Zero;
                    // Rates are chosen in order: a change in goal distance over 50 either way,
                    // then fast follow, then super fast, so fast follow wins when both are set;
                    // otherwise growing and shrinking distance each use 0.13.
                    if (distDelta > -bigChangeFollow || ((distDelta < 0.0f) && (distDelta < bigChangeFollow)))
                    {
                        newCamPos = Vector2.Lerp(pos, camViewPos, followTowardsFastLerp);
                    }
                    else if (fastFollowOverride == true)
                    {
                        // If there is a fast follow anywhere, then everything fast follows.
                        newCamPos = Vector2.Lerp(pos, camViewPos, followTowardsFastLerp);
                    }
                    else if (superFastFollowOverride == true)
                    {
                        newCamPos = Vector2.Lerp(pos, camViewPos, followTowardsSuperFastLerp);
                    }
                    else if (distDelta > 0.0f)
                    {
                        newCamPos = Vector2.Lerp(pos, camViewPos, followTowardsSlowLerp);
                    }
                    else
                    {
                        newCamPos = Vector2.Lerp(pos, camViewPos, followAwayLerp);
                    }

                    pos = newCamPos;
                }
                else
                {
                    // Pos is locked, as will be handled above
                }
            }
            else
            {
                // Paused, no need to get camera info
            }
        }

        // Overrides last one frame, so SetZoomBase, SetYOffset and the follow setters must be
        // called every frame before PostUpdate to stay in effect.
        zoomBase = gameZoomBase;
        yOffset = yOffsetStandard;
        yOffsetOverride = false;
        fastFollowOverride = false;
        superFastFollowOverride = false;
    }

    public void SetZoomBase(float newZoomBase)
    {
        zoomBase = newZoomBase;
    }

    public void SetYOffset(float newYOffset)
    {
        yOffset = newYOffset;
        yOffsetOverride = true;
    }

    public void SetFastFollow()
    {
        fastFollowOverride = true;
    }

    public void SetSuperFastFollow()
    {
        superFastFollowOverride = true;
    }

    public void SetMoveSpeedFast()
    {
        maxMoveSpeed = CamInfo.maxMoveSpeedFast;
    }
    public void SetMoveSpeedMedium()
    {
        maxMoveSpeed = CamInfo.maxMoveSpeedMedium;
    }

    public void SetMoveSpeedSlow()
    {
        maxMoveSpeed = CamInfo.maxMoveSpeedSlow;
    }

    public void SetOffsetAngle(float newAngle)
    {
        offsetAngle = newAngle;
    }

    /// <summary>
    /// pos is negated, so -pos is the camera centre in level units, ignoring shake and lookPos; the
    /// result is the squared distance.
    /// </summary>
    public float DistToCenterSquared(Vector2 checkPos)
    {
        return Vector2.DistanceSquared(-pos, checkPos);
    }

    public void PostUpdate(FrameTime frameTime)
    {
        FinalizeView(frameTime);
        ShakeUpdate(frameTime);
    }
}
