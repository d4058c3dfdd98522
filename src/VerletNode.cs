/*
 * Simulates a rope-like chain of joints with Verlet integration. Bind walks from BindJoint along
 * StartChild links to BindJointTwo, records one point per joint with its rest length and bind-time
 * angle offset, and tags each joint with its index. Each normal Update does heading pulls,
 * distance relaxation, integration with damping, gravity, anchor carry and bend, then angle
 * limits, and finally re-pins the first point to the start anchor and, when active, the last point
 * to the end anchor. pointList and oldPointList are the shared state; their difference is each
 * point's velocity, so many helpers copy one into the other to cancel motion. UpdateDrawInfo turns
 * solved points back into joint positions and local angles.
 */
using System;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Content;
using System.IO;

public class VerletNode : AnimNode
{
    public static float frameTimeMod = 1.0f / 40f;
    protected Skeleton parentSkel;
    /// <summary>
    /// Update does no work for one call while this is false and then sets it back to true, so
    /// clearing it skips exactly the next step; ForceBendFixup forces it on before stepping.
    /// </summary>
    protected bool normalUpdate = true; //exlude for self-quipped stuff, which should only be updated after all it's associated objects have been updated in the anim, or it'll have its update cancelled immediately

    protected Joint bindJointTwo;
    protected int loadedBindJointTwoId = -1;
    /// <summary>
    /// Point 0 is put back on this joint's draw position after every normal Update, and this
    /// joint's movement between steps is what UpdatePoints carries into the chain.
    /// </summary>
    protected Joint startJointAnchor; //may be null
    /// <summary>
    /// When set and endAnchorActive is true, Update pins the last point to it, UpdatePoints
    /// averages both anchors' movement and applies the bend, and the end-anchor variant of the
    /// angle limits is used.
    /// </summary>
    protected Joint endJointAnchor;
    /// <summary>
    /// Clearing this frees the last point and switches to the start-only angle limits, while
    /// HeadingConstraints and the old-position tracking still use endJointAnchor as long as it is
    /// non-null.
    /// </summary>
    protected bool endAnchorActive = true;
    /// <summary>
    /// Only its presence matters in the shown code: Bind and the StartHeading setter accept a
    /// heading count only when it is set, and DebugDraw draws a line to it; the pulled direction
    /// itself comes from the start anchor's angle.
    /// </summary>
    protected Joint startJointHeading;
    protected Joint endJointHeading;

    /// <summary>
    /// Fraction of the anchors' movement since the last step that UpdatePoints adds to every point:
    /// 1 carries the whole chain along with the anchor, 0 leaves it to be dragged only through the
    /// re-pinned end point.
    /// </summary>
    protected float startAttach = 1f;
    /// <summary>
    /// Multiplies every rest length in the distance and angle solvers and in GetTotalLength;
    /// HeadingConstraints uses the unscaled lengths.
    /// </summary>
    protected float chainScale = 1f;
    /// <summary>
    /// Holds the absolute relative angle measured by the previous HandleJointAngleConstraint call,
    /// which decides which limit the next out-of-range first segment is snapped to.
    /// </summary>
    float oldStartAnchorAngle = 0f;

    /// <summary>
    /// It multiplies the angle-limit sign in every angle solver, and SetFacingDir reflects the
    /// interior points whenever it changes.
    /// </summary>
    public float facingDirTotal = 1; //tells the angle limits which direction is forward (just set the sign to positive as default when making a chain-y thing that needs directional angle limits

    /// <summary>
    /// It starts true, so the first normal Update after construction also skips the limits; Update
    /// clears it at the end of each normal step and SetFacingDir sets it again.
    /// </summary>
    public bool skipAngleConstraints = true; //don't try to do the angle constraints if just finished a flip, as there will be a popping

    /// <summary>
    /// Upper bound before binding: InitializePointList shrinks it to the number of joints actually
    /// found on the chain, and every per-point array is sized to it.
    /// </summary>
    public int pointMax = 100;
    /// <summary>
    /// How many following points each point is distance-constrained to; with 2, point i is also
    /// held at the summed rest length of two segments from point i+2, which stiffens the chain.
    /// </summary>
    public int pointLookForward = 1;
    public float startSegmentLength = 5f;
    public float segmentAdd = 0.25f;
    public float minSegmentLength = 1f;
    /// <summary>
    /// Number of full relaxation passes HandleConstraints makes per Update.
    /// </summary>
    int totalIterations = 1;
    /// <summary>
    /// Fraction of the previous step's movement kept as velocity; at 0.8 a point that moved 10
    /// units last step moves 8 this step before constraints.
    /// </summary>
    public float damping = .8f;
    /// <summary>
    /// Gates both interior-point angle solvers; the start-anchor limit in
    /// HandleJointAngleConstraint does not check it.
    /// </summary>
    public bool imposeAngleConstraints = true;
    /// <summary>
    /// Anchor draw positions at the end of the previous UpdatePoints; the difference to the current
    /// positions is the anchor movement that attachVec carries into the chain.
    /// </summary>
    public Vector2 startOldPos;
    public Vector2 endOldPos;

    public VerletNode copyJustMade = null;

    /// <summary>
    /// Current solved positions, one per chain joint; index 0 belongs to BindJoint and the last
    /// index to the end of the chain.
    /// </summary>
    protected Vector2[] pointList;
    /// <summary>
    /// Positions from the previous step; pointList minus oldPointList is each point's Verlet
    /// velocity, so writing a point into both cancels its motion.
    /// </summary>
    protected Vector2[] oldPointList;
    /// <summary>
    /// Difference between each segment's world direction and its joint's draw angle at bind time,
    /// so UpdateDrawInfo can rotate the joint to follow its solved segment.
    /// </summary>
    public float[] angleOffset;
    /// <summary>
    /// Rest length of the segment from point i to point i+1, measured from joint draw positions at
    /// bind time.
    /// </summary>
    float[] segmentLength;
    /// <summary>
    /// Allowed bend range per point in radians, compared with the signed angle the solvers measure;
    /// InitializePointList defaults the minimum to angleStartFuzz and the maximum to pi minus
    /// angleStartFuzz.
    /// </summary>
    public float[] angleLimitMax;
    public float[] angleLimitMin;
    /// <summary>
    /// It is multiplied by facingDirTotal and, in the interior solvers, by the joint's mirroring to
    /// pick the side the range is measured on.
    /// </summary>
    public float[] angleLimitSign;//heading; 1 means rotate -1 means rotate in the negative direction; 0 means don't immpose angle limits for this point

    /// <summary>
    /// Counts points from each end, the end point included, that HeadingConstraints pulls toward
    /// the anchor's direction: a value of n moves n-1 points, so the 1 set by Bind moves none.
    /// </summary>
    protected int startHeadingNum = 0;
    protected int endHeadingNum = 0;
    /// <summary>
    /// UpdatePoints only applies the bend while the end anchor is set and active.
    /// </summary>
    protected float bendFactor = 0f;

    //verlet specific help
    static Vector2 defaultGravVec = new Vector2(0f,0f);
    /// <summary>
    /// Acceleration added each step; UpdatePoints multiplies it by the square of the step in
    /// seconds, so 1000 on Y with a 25 ms step adds 0.625 units of +Y movement per step.
    /// </summary>
    public Vector2 gravVec;

    public Skeleton PublicSkel { get { return parentSkel; } set { parentSkel = value; } }
    public bool NormalUpdate { get { return normalUpdate; } set { normalUpdate = value; } }

    public override Joint BindJointTwo { get { return bindJointTwo; } set { bindJointTwo = value; } }
    /// <summary>
    /// Returns -1 when no end joint is bound.
    /// </summary>
    public override int BindJointTwoId
    {
        get
        {
            if (bindJointTwo != null)
            {
                return bindJointTwo.id;
            }
            return -1;
        }
    }
    public override int LoadedBindJointTwoId { get { return loadedBindJointTwoId; } }
    public Joint StartJointAnchor { get { return startJointAnchor; } set { startJointAnchor = value; } }
    public Joint EndJointAnchor { get { return endJointAnchor; } set { endJointAnchor = value; } }
    public bool EndAnchorActive { get { return endAnchorActive; } set { endAnchorActive = value; } }
    public Joint StartJointHeading { get { return startJointHeading; } set { startJointHeading = value; } }
    public Joint EndJointHeading { get { return endJointHeading; } set { endJointHeading = value; } }
    public float StartAttach { get { return startAttach; } set { startAttach = value; } }
    public float ChainScale { get { return chainScale; } set { chainScale = value; } }
    public int StartHeading
    {
        get
        {
            return startHeadingNum;
        }
        // The setter is ignored unless a start heading joint is bound, so the count cannot be
        // raised on a chain without one.
        set
        {
            if (startJointHeading != null)
            {
                startHeadingNum = value;
            }
        }
    }
    public int EndHeading
    {
        get
        {
            return endHeadingNum;
        }
        // Same rule as StartHeading, checked against the end heading joint.
        set
        {
            if (endJointHeading != null)
            {
                endHeadingNum = value;
            }
        }
    }

    /// <summary>
    /// 0 for no effect; higher for more bend. Also called tangent factor
    /// </summary>
    public float BendFactor { get { return bendFactor; } set { bendFactor = value; } }

    /// <summary>
    /// Only stores the skeleton; the arrays are created by Bind, so the point accessors and Update
    /// need Bind to have run first.
    /// </summary>
    public VerletNode(string nodeName, Skeleton newParentSkel):base(nodeName)
    {
        parentSkel = newParentSkel;
    }

    /// <summary>
    /// Walks pointMax joints down the StartChild links from BindJoint, clearing each joint's link
    /// to this chain, then drops the anchors before the base deletion.
    /// </summary>
    public override void Delete()
    {
        Joint tempJoint = BindJoint;
        for (int i = 0; i < pointMax; ++i)
        {
            tempJoint.SetVerletChain(null,-1);
            tempJoint = (Joint)tempJoint.StartChild;
        }
        startJointAnchor = null;
        endJointAnchor = null;

        base.Delete();
    }

    static Vector3 drawColor = new Vector3(1,1,0);
    static Vector3 pointDrawColor = new Vector3(1,1,1);
    static Vector3 arcDrawColor = new Vector3(0, 1, 0);
    static float arcDrawRadius = 20;
    static Vector3 drawHeadingColor = new Vector3(1, 0.5f, 0.5f);
    /// <summary>
    /// Draws each constrained point's allowed range as an arc around its joint, turned by the
    /// joint's draw angle less pi/2, then a line from each bound end joint to its heading joint.
    /// </summary>
    public override void DebugDraw(DebugDraw ddraw)
    {
        Joint tempJoint = BindJoint;
        for (int i = 0; i < pointMax - 1; ++i)
        {
            if (angleLimitSign[i] != 0)
            {
                ddraw.DrawArc(tempJoint.DrawPos, angleLimitSign[i] * angleLimitMin[i] + tempJoint.drawInfo.angle - Math.PI / 2, angleLimitSign[i] * angleLimitMax[i] + tempJoint.drawInfo.angle - Math.PI / 2, arcDrawRadius,arcDrawColor);
            }
            tempJoint = (Joint)tempJoint.StartChild;
        }

        if (startJointHeading != null)
        {
            ddraw.DrawLine(BindJoint.DrawPos, startJointHeading.DrawPos, drawHeadingColor);
        }

        if (endJointHeading != null)
        {
            ddraw.DrawLine(BindJointTwo.DrawPos, endJointHeading.DrawPos, drawHeadingColor);
        }
    }
    public override void DebugDrawSelected(DebugDraw ddraw)
    {

    }

    //Clicking, overlapping point
    public override bool MouseTouching(GameMouse gameMouse, CamInfo camInfo)
    {
        // Never reports a hit, so the chain cannot be picked by clicking.
        return false;
    }

    /// <summary>
    /// The joints have to be assigned before InitializePointList runs, since it walks from
    /// BindJoint to BindJointTwo and reads the start anchor's draw position, so a start anchor is
    /// required. Each supplied heading joint gets a heading count of 1.
    /// </summary>
    public void Bind(Joint newJoint, Joint newStartAnchor, Joint newStartHeading, Joint newJointTwo, Joint newEndAnchor, Joint newEndHeading)
    {
        BindJoint = newJoint;
        StartJointAnchor = newStartAnchor;
        StartJointHeading = newStartHeading;
        BindJointTwo = newJointTwo;
        EndJointAnchor = newEndAnchor;
        EndJointHeading = newEndHeading;
        if (newStartHeading != null)
        {
            startHeadingNum = 1;
        }
        if (newEndHeading != null)
        {
            endHeadingNum = 1;
        }

        InitializePointList();
    }

    public override void DuplicateBind(AnimNode source, Joint newJoint, Joint newJointTwo)
    {
    }
    public override void Unbind()
    {
        Delete();
    }

    /// <summary>
    /// Sets useAnimData to the given value on each of the pointMax chain joints.
    /// </summary>
    public void SetAnimUpdate(bool animUpdate)
    {
        Joint tempJoint = BindJoint;
        for (int i = 0; i < pointMax; ++i)
        {
            tempJoint.useAnimData = animUpdate;
            tempJoint = (Joint)tempJoint.StartChild;
        }
    }

    /// <summary>
    /// Copies the solved point into the joint's draw position, then, for every point but the last,
    /// aims the joint along its outgoing segment: the segment's world angle minus the bind-time
    /// offset is the wanted angle, and the parent's angle is subtracted to make it local. Joints
    /// with a negative index are left alone.
    /// </summary>
    public void UpdateDrawInfo(Joint vJoint)
    {
        if (vJoint.VerletPointIndex >= 0)
        {
            vJoint.ExplicitSetDrawPos(pointList[vJoint.VerletPointIndex]);
        }
        if (vJoint.VerletPointIndex >= 0 && vJoint.VerletPointIndex < pointMax - 1)
        {
            Vector2 segmentVector = pointList[vJoint.VerletPointIndex + 1] - pointList[vJoint.VerletPointIndex];
            float newAngle = (float)Math.Atan2(segmentVector.Y, segmentVector.X);
            // For a segment from (0,0) to (10,0) with offset 0.2, totalAngle is -0.2; under an
            // unmirrored parent drawn at 0.5 the first joint's Angle becomes -0.7.
            float totalAngle = newAngle - angleOffset[vJoint.VerletPointIndex];
            if (vJoint.Parent is Joint)
            {
                Joint parent = (Joint)vJoint.Parent;
                // The first chain joint subtracts its parent's world draw angle, while later ones
                // subtract the parent's Angle property.
                if (vJoint.VerletPointIndex == 0)
                {
                    // Mirrored joints need the angle reflected: a negative X scale adds pi, a
                    // negative Y scale adds twice the offset, and both negative subtracts twice
                    // the offset and adds pi only when the offset's magnitude is at most half of
                    // MathHelp.C_HALFPI.
                    if (vJoint.drawInfo.scale.X < 0 && vJoint.drawInfo.scale.Y < 0)
                    {
                        if (Math.Abs(angleOffset[vJoint.VerletPointIndex]) > MathHelp.C_HALFPI / 2)
                        {
                            vJoint.Angle = totalAngle - parent.drawInfo.angle
                            - 2 * angleOffset[vJoint.VerletPointIndex];
                        }
                        else
                        {
                            vJoint.Angle = totalAngle - parent.drawInfo.angle + MathHelp.C_PI
                                - 2 * angleOffset[vJoint.VerletPointIndex];
                        }
                    }
                    else if (vJoint.drawInfo.scale.Y < 0)
                    {
                        vJoint.Angle = totalAngle - parent.drawInfo.angle
                            + 2 * angleOffset[vJoint.VerletPointIndex];
                    }
                    else if (vJoint.drawInfo.scale.X < 0)
                    {
                        vJoint.Angle = totalAngle - parent.drawInfo.angle + MathHelp.C_PI;
                            
                    }
                    else
                    {
                        vJoint.Angle = totalAngle - parent.drawInfo.angle;
                    }
                }
                else
                {
                    if (vJoint.drawInfo.scale.X < 0 && vJoint.drawInfo.scale.Y < 0)
                    {
                        if (Math.Abs(angleOffset[vJoint.VerletPointIndex]) > MathHelp.C_HALFPI / 2)
                        {
                            vJoint.Angle = totalAngle - parent.Angle
                            - 2 * angleOffset[vJoint.VerletPointIndex];
                        }
                        else
                        {
                            vJoint.Angle = totalAngle - parent.Angle + MathHelp.C_PI
                                - 2 * angleOffset[vJoint.VerletPointIndex];
                        }
                    }
                    else if (vJoint.drawInfo.scale.Y < 0)
                    {
                        vJoint.Angle = totalAngle - parent.Angle
                            + 2 * angleOffset[vJoint.VerletPointIndex];
                    }
                    else if (vJoint.drawInfo.scale.X < 0)
                    {
                        vJoint.Angle = totalAngle - parent.Angle + MathHelp.C_PI;
                    }
                    else
                    {
                        vJoint.Angle = totalAngle - parent.Angle;
                    }
                }
            }
            else
            {
                // Without a Joint parent the wanted world angle becomes the joint's angle
                // directly.
                vJoint.Angle = totalAngle;
            }

        }
    }

    /// <summary>
    /// These accessors index the per-point arrays directly, so index has to be below pointMax and
    /// Bind must have created the arrays.
    /// </summary>
    public void SetAngleLimitMin(int index, float newMin)
    {
        angleLimitMin[index] = newMin;
    }
    public float GetAngleLimitMin(int index)
    {
        return angleLimitMin[index];
    }
    public void SetAngleLimitMax(int index, float newMax)
    {
        angleLimitMax[index] = newMax;
    }
    public float GetAngleLimitMax(int index)
    {
        return angleLimitMax[index];
    }
    public void SetAngleLimitSign(int index, float newSign)
    {
        angleLimitSign[index] = newSign;
    }
    public float GetAngleLimitSign(int index)
    {
        return angleLimitSign[index];
    }
    static float angleStartFuzz = 0.4f; //if heading is within this angle of being directly 180 degrees from the start anchor angle, hold up on the angle constraint handling (this is so if the bind is initully positioned as 180 degrees from the anchor, there's not any funny local minima

    /// <summary>
    /// Copies every current position into the old list, so the next integration step starts each
    /// point at rest.
    /// </summary>
    public void RemoveVelocity()
    {
        for (int i = 0; i < pointMax; ++i)
        {
            oldPointList[i] = pointList[i];
        }
    }

    /// <summary>
    /// Largest rotation, in radians, HandleAngleConstraintEndAnchor applies to a point in one step.
    /// </summary>
    static float maxAngleMotion = 3;
    /// <summary>
    /// Magnitude bendFactor takes, with its sign kept, during the first phase of ForceBendFixup.
    /// </summary>
    static float bendFixupMult = 1;

    /// <summary>
    /// Translates the whole chain so point 0 lands on newPos and cancels all velocity. The anchor
    /// old positions are reset to their current draw positions so the next UpdatePoints does not
    /// also add the anchors' earlier movement on top of the snap.
    /// </summary>
    public void Snap(Vector2 newPos)
    {
        if (startJointAnchor != null)
        {
            startOldPos = startJointAnchor.drawInfo.pos;
        }
        if (endJointAnchor != null)
        {
            endOldPos = endJointAnchor.drawInfo.pos;
        }
        Vector2 difVec = newPos - pointList[0];
        for (int i = 0; i < pointMax; ++i)
        {
            pointList[i] += difVec;
            oldPointList[i] = pointList[i];
        }
    }

    public Vector2 GetPointPos(int index)
    {
        return pointList[index];
    }

    public Vector2 GetOldPointPos(int index)
    {
        return oldPointList[index];
    }

    /// <summary>
    /// Moves one point without touching its neighbours and cancels its velocity; the distance
    /// constraints pull the rest on the next Update.
    /// </summary>
    public void SetPointPosAbs(Vector2 setVec, int index)
    {
        pointList[index] = setVec;
        oldPointList[index] = setVec;
    }

    /// <summary>
    /// Shifts point index and everything after it by the same offset, lets one Update(0) settle the
    /// constraints with no gravity term, then cancels all velocity so the shift does not carry into
    /// later steps. If normalUpdate is false the Update call only resets that flag.
    /// </summary>
    public void SetPointPos(Vector2 setVec, int index)
    {
        Vector2 difVec = setVec - pointList[index];
        for (int i = index; i < pointMax; ++i)
        {
            pointList[i] += difVec;
            oldPointList[i] = pointList[i];
        }
        Update(0);
        for (int i = 0; i < pointMax; ++i)
        {
            oldPointList[i] = pointList[i];
        }
    }

    /// <summary>
    /// Steps the simulation updateNum times and cancels velocity after each step, so the chain
    /// relaxes into its constraints without building momentum.
    /// </summary>
    public void ForceUpdate(int updateNum, float timeStep)
    {
        for (int i = 0; i < updateNum; ++i)
        {
            Update(timeStep);
            for (int j = 0; j < pointMax; ++j)
            {
                oldPointList[j] = pointList[j];
            }
        }
    }


    /// <summary>
    /// Shifts point index and every later point by addVec. When removeVelocity is false the old
    /// positions stay behind, so the shift becomes velocity and keeps moving those points on later
    /// steps.
    /// </summary>
    public void AddPointPos(Vector2 addVec, int index, bool removeVelocity)
    {
        for (int i = index; i < pointMax; ++i)
        {
            pointList[i] += addVec;
            if (removeVelocity)
            {
                oldPointList[i] = pointList[i];
            }
        }
    }
    /// <summary>
    /// Moves only one point and cancels its velocity.
    /// </summary>
    public void AddPointPosSingle(Vector2 addVec, int index)
    {
        pointList[index] += addVec;
        oldPointList[index] = pointList[index];
    }
    /// <summary>
    /// Moves a point together with its old position, so its velocity is kept, and changes the rest
    /// length of the segment behind it by the part of addVec along that segment: with the previous
    /// point at (0,0), this one at (10,0) and addVec (2,0), the length grows by 2. Later points are
    /// shifted only when neither the segment nor addVec is zero; for index 0 only the point itself
    /// moves.
    /// </summary>
    public void PermaMovePoint(Vector2 addVec, int index)
    {
        Vector2 oldPos = pointList[index];
        pointList[index] += addVec;
        oldPointList[index] += addVec;
        if (index > 0)
        {
            Vector2 baseVec = pointList[index] - pointList[index - 1];
            Vector2 difVec = addVec;
            if (baseVec != Vector2.Zero && difVec != Vector2.Zero)
            {
                baseVec.Normalize();
                difVec.Normalize();
                float angleTemp = Vector2.Dot(baseVec, difVec);
                segmentLength[index - 1] += angleTemp * addVec.Length();
                for (int i = index + 1; i < pointMax; ++i)
                {
                    pointList[i] += addVec;
                    oldPointList[i] += addVec;
                }
            }
        }
    }

    /// <summary>
    /// Pins the last point and BindJointTwo to the end anchor's draw position with no velocity;
    /// endJointAnchor must be set.
    /// </summary>
    public void SetEndPointToAnchor()
    {
        pointList[pointMax - 1] = endJointAnchor.DrawPos;
        oldPointList[pointMax - 1] = pointList[pointMax-1];
        BindJointTwo.ExplicitSetDrawPos(endJointAnchor.DrawPos);
    }

    /// <summary>
    /// Called by RevInstructionPlayer; this doesn't need to be more general
    /// </summary>
    public void SetAnchorFromEndPoint()
    {
        // Makes the end anchor follow the solved chain: its local position becomes the vector from
        // the first to the last point, its angle is zeroed and its draw position set to the last
        // point. With the first point at (5,5) and the last at (25,10) the anchor's Pos becomes
        // (20,5); a one-point chain leaves the anchor unchanged.
        if (pointMax > 1)
        {
            Vector2 offsetVec = pointList[pointMax - 1] - pointList[0];
            endJointAnchor.Pos = offsetVec;
            endJointAnchor.Angle = 0;
            endJointAnchor.ExplicitSetDrawPos(pointList[pointMax - 1]);
        }
    }

    /// <summary>
    /// Walks the chain's pointMax joints and unbinds the whole chain if delJoint is one of them,
    /// returning whether it did.
    /// </summary>
    public bool CheckUnbind(Joint delJoint)
    {
        int i = 0;
        Joint tempJoint = BindJoint;
        while (i < pointMax)
        {
            if (tempJoint == delJoint)
            {
                Unbind();
                return true;
            }
            tempJoint = (Joint)tempJoint.StartChild;
            ++i;
        }
        return false;
    }

    /// <summary>
    /// Rebuilds every per-point array from the joints' current draw positions, so each point starts
    /// at rest, and resets the anchor old positions so no movement is carried on the first step.
    /// </summary>
    void InitializePointList()
    {
        Joint tempJoint = BindJoint;

        startOldPos = startJointAnchor.DrawPos;
        if (endJointAnchor != null)
        {
            endOldPos = endJointAnchor.DrawPos;
        }

        //Make sure there's joint for every verlet point; shorten chain if there isn't
        int tempPointMax = 0;
        // Counts joints down the StartChild links, stopping at BindJointTwo, at a missing child or
        // at the current pointMax. For A to B to C with C as BindJointTwo the count reaches 2 and
        // pointMax becomes 3; if B had no child it stops at 1 and pointMax becomes 2. Since the
        // cap is the current pointMax, the result is at most one more than it.
        while (tempPointMax < pointMax && tempJoint != BindJointTwo && tempJoint != null)
        {
            tempJoint = (Joint)tempJoint.StartChild;
            if (tempJoint != null)
            {
                ++tempPointMax;
            }
        }
        pointMax = tempPointMax + 1;

        pointList = new Vector2[pointMax];
        oldPointList = new Vector2[pointMax];
        angleOffset = new float[pointMax];
        angleLimitMax = new float[pointMax];
        angleLimitMin = new float[pointMax];
        angleLimitSign = new float[pointMax];
        segmentLength = new float[pointMax];

        // Binding resets gravity to the zero default.
        gravVec = defaultGravVec;

        tempJoint = BindJoint; // need to start out by updating the bind joint

        if (tempJoint != null)
        {
            for (int i = 0; i < pointMax; ++i)
            {
                pointList[i] = new Vector2(tempJoint.DrawPos.X, tempJoint.DrawPos.Y);
                oldPointList[i] = pointList[i];
                // Registers this chain and the point index on the joint; Delete clears the same
                // link with null and -1.
                tempJoint.SetVerletChain(this, i);
                Joint oldJoint = tempJoint;
                tempJoint = (Joint)tempJoint.StartChild;
                if (tempJoint != null)
                {
                    Vector2 difVec = tempJoint.DrawPos -  oldJoint.DrawPos;
                    // The offset is the segment's world direction minus the joint's own draw
                    // angle; a segment pointing at pi/2 from a joint drawn at 1.0 gives about
                    // 0.571.
                    float newAngle = (float)Math.Atan2(difVec.Y, difVec.X) - oldJoint.drawInfo.angle;
                    angleOffset[i] = newAngle;
                    segmentLength[i] = difVec.Length();
                }
                // Every point starts with the default range but sign 0, so no angle limit acts
                // until a sign is set.
                angleLimitMax[i] = MathHelp.C_PI - angleStartFuzz;
                angleLimitMin[i] = angleStartFuzz;
                angleLimitSign[i] = 0;
            }
        }
    }

    /// <summary>
    /// Sums the rest lengths scaled by chainScale and by the average absolute draw scale of each
    /// segment's starting joint; a 10-unit segment on a joint drawn at (2,-1) contributes 15.
    /// </summary>
    public float GetTotalLength()
    {
        Joint tempJoint = BindJoint;
        float totalLength = 0f;
        for (int i = 0; i < pointMax; ++i)
        {
            Vector2 tempScale = tempJoint.DrawScale;
            float gridScale = 0.5f * (Math.Abs(tempScale.X) + Math.Abs(tempScale.Y));
            totalLength += segmentLength[i] * gridScale * chainScale;
            tempJoint = (Joint)tempJoint.StartChild;
        }
        return totalLength;
    }

    /// <summary>
    /// Gives every segment the same rest length.
    /// </summary>
    public void SetSegmentLengths(float newLength)
    {
        for (int i = 0; i < pointMax; ++i)
        {
            segmentLength[i] = newLength;
        }
    }

    // move all the way sideways to hit a slight edge case for scorpion's punching anim
    public void ForceBendFixup(int bigBendloopNum, int recoverLoopNum, float timeStep)
    {
        // Forced on so the first Update is not swallowed by a pending skip.
        normalUpdate = true;
        if (EndJointAnchor != null)
        {
            
            // The first phase steps with bendFactor at plus or minus bendFixupMult, keeping its
            // sign, then restores the original value; a zero bendFactor skips this phase.
            if (bendFactor != 0)
            {
                float oldBend = bendFactor;
                bendFactor = bendFactor > 0 ? bendFixupMult : -bendFixupMult;

                for (int i = 0; i < bigBendloopNum; ++i)
                {
                    Update(timeStep);
                    for(int j = 0; j < pointMax; ++j)
                    {
                        oldPointList[j] = pointList[j];
                    }
                }
                bendFactor = oldBend;
            }
            
            // The recovery phase steps with the restored settings; both phases cancel velocity
            // after each step, and nothing runs without an end anchor.
            for (int i = 0; i < recoverLoopNum; ++i)
            {
                Update(timeStep);
                for (int j = 0; j < pointMax; ++j)
                {
                    oldPointList[j] = pointList[j];
                }
            }
        }
    }

    void FlipPoint(int index, float dir)
    {
        // The point is reflected across the line through its neighbours, so the chain flips sides
        // and its lengths are kept. This divides by the neighbours' distance, so coincident
        // neighbours give NaN.
        Vector2 chainVector = pointList[index + 1] - pointList[index - 1];
        float chainSegment = chainVector.Length();

        Vector2 offsetVector = pointList[index] - pointList[index - 1];
        float dot = Vector2.Dot(offsetVector, chainVector);
        // With neighbours at (0,0) and (10,0) and the point at (5,3), dot becomes 0.5, the foot of
        // the perpendicular is (5,0) and the point moves to (5,-3).
        dot /= chainSegment * chainSegment;
        Vector2 newCommonPoint = new Vector2((chainVector.X * dot) + pointList[index - 1].X, (chainVector.Y * dot) + pointList[index - 1].Y);
        Vector2 flippedVector = newCommonPoint - pointList[index];
        pointList[index] = flippedVector + newCommonPoint;
        oldPointList[index] = pointList[index];
    }

    /// <summary>
    /// Reflects a point across the line through point 0 along axis. The projection is not divided
    /// by the axis length, so axis is treated as a unit vector: with axis (1,0) and point 0 at the
    /// origin, (4,2) becomes (4,-2).
    /// </summary>
    void FlipPointAxis(int index, float dir, Vector2 axis)
    {
        float chainSegment = 1;
        Vector2 offsetVector = pointList[index] - pointList[0];
        float dot = Vector2.Dot(offsetVector, axis);
        dot /= chainSegment * chainSegment;
        Vector2 newCommonPoint = new Vector2((axis.X * dot) + pointList[0].X, (axis.Y * dot) + pointList[0].Y);
        Vector2 flippedVector = newCommonPoint - pointList[index];
        pointList[index] = flippedVector + newCommonPoint;
        oldPointList[index] = pointList[index];
    }

    /// <summary>
    /// Only a change of direction does anything. Interior points are reflected one by one from the
    /// start, each across its neighbours after the earlier one has already moved, and both end
    /// points stay put; the next Update then skips the angle limits.
    /// </summary>
    public void SetFacingDir(int newDir)
    {
        if (newDir != facingDirTotal)
        {
            facingDirTotal = newDir;
            for (int i = 1; i < pointMax - 1; ++i)
            {
                FlipPoint(i, facingDirTotal);
            }
            skipAngleConstraints = true;
        }
    }


    /// <summary>
    /// timeStep is taken as milliseconds; Update(0) still relaxes the chain, applies damped
    /// velocity and carries anchor movement, only the gravity term vanishes.
    /// </summary>
    public void Update(float timeStep)
    { 
        if (normalUpdate)
        {
            bool changedLastPoint = false;
            bool allMinLimitsHit = false;

            //set the intermediate heading points
            HeadingConstraints();

            HandleConstraints();
            UpdatePoints(timeStep);
            HandleAllAngleConstraints(ref changedLastPoint, ref allMinLimitsHit);

            // Point 0 moves during relaxation and integration like any other, so it is put back on
            // the start anchor here; BindJoint's draw position is set here because UpdatePoints
            // skips that joint.
            pointList[0] = startJointAnchor.DrawPos;
            oldPointList[0] = pointList[0];

            BindJoint.ExplicitSetDrawPos(startJointAnchor.DrawPos);

            if (endJointAnchor != null && endAnchorActive)
            {
                SetEndPointToAnchor();
            }

            // Cleared after one normal step, so a flip skips the limits exactly once.
            skipAngleConstraints = false;
        }
        else
        {
            // A skipped step does no work and re-arms normal updating for the next call.
            normalUpdate = true;
        }
    }

    /// Pull any intermediate heading points that need to be by the forGrapple stuff at the moment
    public void HeadingConstraints()
    {
        if (startJointAnchor != null)
        {
            Vector2 currentVec = pointList[0];
            Vector2 dirVec = MathHelp.AngToVector(startJointAnchor.drawInfo.angle);
            if (startJointAnchor.drawInfo.scale.X < 0)
            {
                dirVec = -dirVec;
            }
            for (int i = 1; i < startHeadingNum; ++i)
            {
                currentVec += segmentLength[i - 1] * dirVec;
                pointList[i] = Vector2.Lerp(currentVec, pointList[i], 0.5f);
                oldPointList[i] = pointList[i];
            }
        }
        // The end side mirrors this from the last point inward, using the end anchor's angle
        // mapped to pi minus it when its X scale is negative; it runs whenever an end anchor
        // exists, even while inactive.
        if (endJointAnchor != null)
        {
            Vector2 currentVec = pointList[pointList.Length - 1];
            float dirAngle = endJointAnchor.drawInfo.angle;
            if (endJointAnchor.drawInfo.scale.X < 0)
            {
                dirAngle = -dirAngle + MathHelp.C_PI;
            }
            Vector2 dirVec = MathHelp.AngToVector(dirAngle);
            int endPoint = pointList.Length - 1;

            for (int i = 1; i < endHeadingNum; ++i)
            {
                currentVec += segmentLength[endPoint - i] * dirVec;
                pointList[endPoint - i] = Vector2.Lerp(currentVec, pointList[endPoint - i], 0.5f);
                oldPointList[endPoint - i] = pointList[endPoint - i];
            }
        }
    }

    /// <summary>
    /// Relaxes distances pairwise: each point is tied to the next pointLookForward points at the
    /// summed rest length of the segments between them, and both points of a pair move half the
    /// error along their joining line. Each rest length is scaled by chainScale and by the average
    /// absolute draw scale of the joint at the far end of that segment.
    /// </summary>
    public void HandleConstraints()
    {
        for (int j = 0; j < totalIterations; ++j)
        {
            Joint tempJoint = BindJoint;
            for (int i = 0; i < pointMax; ++i)
            {
                Joint tempSearchJoint = (Joint)tempJoint.StartChild;

                float totalLength = 0f;
                for (int k = 1; k < pointLookForward + 1; ++k)
                {
                    int index1 = i + k;
                    // Pairs past the last point are skipped.
                    if (index1 >= pointMax)
                    {
                        index1 = pointMax;
                    }
                    else
                    {
                        Vector2 tempScale = tempSearchJoint.DrawScale;
                        float gridScale = 0.5f * (Math.Abs(tempScale.X) + Math.Abs(tempScale.Y));

                        totalLength += segmentLength[index1 - 1] * chainScale * gridScale;

                        Vector2 difVec = pointList[i] - pointList[index1];

                        float Distance = difVec.Length();

                        //protect divide by zero error
                        if (Distance > 0)
                        {
                            // With a rest length of 10 and points 12 apart, Difference is 2/12 and
                            // each point moves 1 unit toward the other, leaving them exactly 10
                            // apart.
                            float Difference = (Distance - totalLength) / Distance;

                            pointList[i] -= difVec * 0.5f * Difference;
                            pointList[index1] += difVec * 0.5f * Difference;
                        }

                        tempSearchJoint = (Joint)tempSearchJoint.StartChild;
                    }
                }

                tempJoint = (Joint)tempJoint.StartChild;
            }
        }
    }



    /// <summary>
    /// Runs the interior solver chosen by whether the end anchor is active over points 1 through
    /// pointMax-2; the joint passed with point i is the chain joint at index i-1, starting from
    /// BindJoint. allMinLimitsHit is set when any point was pushed back to its minimum.
    /// </summary>
    public void HandleAllAngleConstraints(ref bool changedLastPoint, ref bool allMinLimitsHit)
    {
        if (!skipAngleConstraints)
        {
            Joint tempJoint;
            int i;
            if (EndJointAnchor != null && endAnchorActive)
            {
                tempJoint = BindJoint;

                for (i = 1; i < pointMax - 1; ++i)
                {
                    if (HandleAngleConstraintEndAnchor(i, tempJoint, ref changedLastPoint) == 1)
                    {
                        allMinLimitsHit = true;
                    }
                    tempJoint = (Joint)tempJoint.StartChild;
                }
            }
            else
            {
                tempJoint = BindJoint;

                for (i = 1; i < pointMax - 1; ++i)
                {
                    if (HandleAngleConstraint(i, tempJoint, ref changedLastPoint) == 1)
                    {
                        allMinLimitsHit = true;
                    }
                    tempJoint = (Joint)tempJoint.StartChild;
                }
            }
            // The first segment is limited against the start anchor only when no end anchor is
            // bound at all.
            if (endJointAnchor == null)
            {
                HandleJointAngleConstraint(0, startJointAnchor, ref oldStartAnchorAngle);
            }
        }
    }

    /// <summary>
    /// Limits the first segment's direction against the start anchor's draw angle turned by pi. The
    /// measured value is the signed segment angle minus that reference; when it leaves the range,
    /// point 1 is placed one scaled rest length from point 0 at either the signed maximum or the
    /// minimum, each plus the reference, and its velocity is cancelled.
    /// </summary>
    void HandleJointAngleConstraint(int index, Joint joint, ref float oldJointAngle)
    {
        //angle limits with end anchor
        if (angleLimitSign[index] != 0)
        {
            Vector2 segmentVector = pointList[index + 1] - pointList[index];
            double averageAngle = 0.5f * (angleLimitMin[index] + angleLimitMax[index]);
            double segmentAngle = Math.Atan2(segmentVector.Y,
                segmentVector.X);
            double segmentAngleModded = MathHelp.ConvertAngle(segmentAngle);
            double jointAngle = joint.drawInfo.angle - Math.PI;
            jointAngle = MathHelp.ConvertAngle(jointAngle);
            double angleDif = segmentAngleModded;
            double jointAngleDif = jointAngle;
            double scaleX = 1;
            double scale = angleLimitSign[index] * facingDirTotal * scaleX; //flip direction by making it subtracted
            double newTotal = 0;

            newTotal = (scale * angleDif) - jointAngleDif;

            double actualNewTotal = newTotal;

            if (actualNewTotal < angleLimitMin[index] || actualNewTotal > angleLimitMax[index])
            {
                double newAngle = 0;
                // The maximum side is taken whenever the angle stored from the previous call
                // exceeds the middle of the range, the minimum side otherwise.
                if (actualNewTotal > angleLimitMax[index] && oldJointAngle > averageAngle
                    || oldJointAngle > averageAngle) //the found angle froze ont he last point, but the joint is on the other side
                {
                    newAngle = scale * angleLimitMax[index] + jointAngle;
                }
                else
                {
                    newAngle = angleLimitMin[index] + jointAngle;
                }

                Vector2 newSegmentVector = new Vector2(0, 0);
                newSegmentVector.X = segmentLength[index] * chainScale
                    * (float)Math.Cos(newAngle);
                newSegmentVector.Y = segmentLength[index] * chainScale
                    * (float)Math.Sin(newAngle);

                Vector2 newgoalPos = Vector2.Zero;

                newgoalPos.X = newSegmentVector.X + pointList[index].X;
                newgoalPos.Y = newSegmentVector.Y + pointList[index].Y;

                pointList[index + 1] = newgoalPos;
                oldPointList[index + 1] = newgoalPos;
            }

            // The absolute measured angle is stored for the next call's side choice whether or not
            // a correction was made.
            oldJointAngle = (float)(Math.Abs(newTotal));
        }
    }

    /// <summary>
    /// Measures the bend at point i between the segment back to point i-1 and the segment forward,
    /// using the end anchor's draw position as the forward end when i+1 is the last point. Out of
    /// range, it swings point i itself around point i-1 by the signed shortfall, clamped to
    /// maxAngleMotion, keeping that segment's scaled rest length. Returns 2 for the maximum side, 1
    /// for the minimum side and -1 when nothing changed.
    /// </summary>
    int HandleAngleConstraintEndAnchor(int i, Joint joint, ref bool changedLastPoint)
    {
        if (imposeAngleConstraints)
        {
            //This won't work for prehensile stuff; something with a lastPoint being an anchor point, not necessarily the true one
            if (i > 0 && i < pointMax - 1 && pointMax > 2
                && angleLimitSign[i] != 0)
            {
                Vector2 nextPoint = pointList[i + 1];
                if (i + 1 == pointMax - 1)
                {
                    nextPoint = endJointAnchor.DrawPos;
                }
                Vector2 segmentVector = pointList[i - 1] - pointList[i];
                double segmentAngle = Math.Atan2(segmentVector.Y,
                    segmentVector.X);
                double segmentAngleModded = MathHelp.ConvertAngle(segmentAngle);

                Vector2 lastSegmentVector = nextPoint - pointList[i];
                double lastSegmentAngle = Math.Atan2(lastSegmentVector.Y,
                    lastSegmentVector.X);
                double lastSegmentAngleModded = MathHelp.ConvertAngle(lastSegmentAngle);

                //this stuff has to do with angle limits for points that are now flipped 
                //(flipped is changed from their base angle by 180 degrees)

                double scaleX = 1;

                // A zero or negative draw scale on either axis flips the side the range is
                // measured on; HandleAngleConstraint flips only on strictly negative scales.
                scaleX = (joint.DrawScale.X <= 0 || joint.DrawScale.Y <= 0) ? -1 : 1;

                //has to move with the way the bind point can flip between -1 and 1
                //resets valid angle limit region to what it was originally

                double scale = angleLimitSign[i] * facingDirTotal * scaleX; //flip direction by making it subtracted

                double angleDif = 0;

                // When the scaled forward angle exceeds the scaled back angle the difference would
                // be negative, so it is raised by a full turn.
                if (scale * lastSegmentAngleModded > scale * segmentAngleModded)
                {
                    angleDif = (2 * Math.PI
                        + scale * (segmentAngleModded - lastSegmentAngleModded));
                }
                else
                {
                    angleDif = (scale * (segmentAngleModded - lastSegmentAngleModded));
                }

                double newTotal = angleDif;


                double actualNewTotal = newTotal;

                if (actualNewTotal < angleLimitMin[i]
                    || actualNewTotal > angleLimitMax[i])
                {
                    //I actually like the discontinuity

                    double rotateAngle = 0;
                    if (actualNewTotal > angleLimitMax[i])
                    {
                        // With scale 1, a measured 1.2 and a maximum of 1.0, rotateAngle is -0.2,
                        // turning point i 0.2 radians back around point i-1.
                        rotateAngle = scale * (angleLimitMax[i] - actualNewTotal);
                    }
                    else
                    {
                        rotateAngle = scale * (angleLimitMin[i]
                            - actualNewTotal);
                    }

                    //sometimes, you can cloud this up pretty bad if the anchor is being hit with a hammmer while
                    //the angle is capped
                    if (rotateAngle > maxAngleMotion)
                    {
                        rotateAngle = maxAngleMotion;
                    }
                    else if (rotateAngle < -maxAngleMotion)
                    {
                        rotateAngle = -maxAngleMotion;
                    }

                    Vector2 newSegmentVector = new Vector2(0, 0);
                    // segmentAngleModded minus pi is the direction from point i-1 to point i, so
                    // adding rotateAngle swings point i about point i-1.
                    double newAngle = rotateAngle + segmentAngleModded - Math.PI;
                    newSegmentVector.X = segmentLength[i - 1] * chainScale
                                            * (float)Math.Cos(newAngle);
                    newSegmentVector.Y = segmentLength[i - 1] * chainScale
                                            * (float)Math.Sin(newAngle);


                    Vector2 newgoalPos = Vector2.Zero;

                    newgoalPos.X = newSegmentVector.X + pointList[i - 1].X;
                    newgoalPos.Y = newSegmentVector.Y + pointList[i - 1].Y;

                    pointList[i] = newgoalPos;
                    oldPointList[i] = pointList[i];
                    // changedLastPoint is raised when i is the point just before the last one.
                    if (i + 1 == pointMax - 1)
                    {
                        changedLastPoint = true;
                    }

                    segmentVector = pointList[i - 1] - pointList[i];
                    segmentAngle = Math.Atan2(segmentVector.Y,
                        segmentVector.X);
                    segmentAngleModded = MathHelp.ConvertAngle(segmentAngle);

                    return (actualNewTotal > angleLimitMax[i] ? 2 : 1);

                }
            }
        }
        return -1;
    }

    /// <summary>
    /// Same bend measurement as the end-anchor variant, but an out-of-range bend is fixed by moving
    /// the next point: point i+1 is placed one scaled rest length from point i at the back angle
    /// minus the signed limit. With point i-1 at (0,10), point i at (0,0), point i+1 at (10,0) and
    /// scale 1, the bend is pi/2; against a maximum of 1.0 the next point moves to angle about
    /// 0.571, bending exactly 1.0. Returns 2, 1 or -1 as the other variant does.
    /// </summary>
    int HandleAngleConstraint(int i, Joint joint, ref bool changedLastPoint)
    {
        if (imposeAngleConstraints)
        {
            //This won't work for prehensile stuff; something with a lastPoint being an anchor point, not necessarily the true
            if (i > 0 && i < pointMax - 1 && pointMax > 2
                && angleLimitSign[i] != 0)
            {
                Vector2 segmentVector = pointList[i - 1] - pointList[i];
                double segmentAngle = Math.Atan2(segmentVector.Y,
                    segmentVector.X);
                double segmentAngleModded = MathHelp.ConvertAngle(segmentAngle);

                Vector2 lastSegmentVector = pointList[i + 1] - pointList[i];
                double lastSegmentAngle = Math.Atan2(lastSegmentVector.Y,
                    lastSegmentVector.X);
                double lastSegmentAngleModded = MathHelp.ConvertAngle(lastSegmentAngle);

                //this stuff has to do with angle limits for points that are now flipped 
                //(flipped is changed from their base angle by 180 degrees)

                double scaleX = 1;

                scaleX = (joint.DrawScale.X < 0 || joint.DrawScale.Y < 0) ? -1 : 1;

                //has to move with the way the bind point can flip between -1 and 1
                //resets valid angle limit region to what it was originally

                double scale = angleLimitSign[i] * facingDirTotal * scaleX; //flip direction by making it subtracted

                double angleDif = 0;

                if (scale * lastSegmentAngleModded > scale * segmentAngleModded)
                {
                    angleDif = (2 * Math.PI +
                                scale * (segmentAngleModded - lastSegmentAngleModded));
                }
                else
                {
                    angleDif = (scale * (segmentAngleModded - lastSegmentAngleModded));
                }

                double newTotal = angleDif;


                double actualNewTotal = newTotal;



                if (actualNewTotal < angleLimitMin[i]
                    || actualNewTotal > angleLimitMax[i])
                {
                    //I actually like the discontinuity

                    double newAngle = 0;
                    if (actualNewTotal > angleLimitMax[i])
                    {
                        newAngle = segmentAngleModded - scale * angleLimitMax[i];
                    }
                    else
                    {
                        newAngle = segmentAngleModded - scale * angleLimitMin[i];
                    }

                    Vector2 newSegmentVector = new Vector2(0, 0);
                    newSegmentVector.X = segmentLength[i] * chainScale
                        * (float)Math.Cos(newAngle);
                    newSegmentVector.Y = segmentLength[i] * chainScale
                        * (float)Math.Sin(newAngle);

                    Vector2 newgoalPos = Vector2.Zero;

                    newgoalPos.X = newSegmentVector.X + pointList[i].X;
                    newgoalPos.Y = newSegmentVector.Y + pointList[i].Y;

                    pointList[i + 1] = newgoalPos;
                    oldPointList[i + 1] = pointList[i + 1];
                    if (i + 1 == pointMax - 1)
                    {
                        changedLastPoint = true;
                    }

                    return (actualNewTotal > angleLimitMax[i] ? 2 : 1);

                }
            }
        }

        return -1;
    }

    /// <summary>
    /// Integrates one Verlet step: each point keeps damping times its previous movement plus
    /// gravity, then receives the anchor carry attachVec and the bend push bendVec. milliseconds is
    /// converted to seconds only for the gravity term.
    /// </summary>
    public void UpdatePoints(float milliseconds)
    {
        float newTime = milliseconds * 0.001f;
        Vector2 gravVec = this.gravVec * newTime * newTime;
        Joint tempJoint = BindJoint;

        Vector2 attachVec;
        Vector2 bendVec = Vector2.Zero;
        if (endJointAnchor != null && endAnchorActive)
        {
            // With an active end anchor the bend push is bendFactor times the start-minus-end
            // anchor vector rotated by -C_HALFPI, scaled by the start anchor's average absolute
            // draw scale; the sign flips once per negative scale axis, so mirroring on both axes
            // leaves it unchanged. The carried movement is the average of both anchors' movement
            // since the last step.
            Vector2 perpDir = startJointAnchor.DrawPos - EndJointAnchor.DrawPos;
            Vector2 gridScale = startJointAnchor.DrawScale;
            float gridTotal = 0.5f * (Math.Abs(gridScale.X) + Math.Abs(gridScale.Y));
            if (gridScale.X < 0)
            {
                gridTotal *= -1;
            }
            if (gridScale.Y < 0)
            {
                gridTotal *= -1;
            }
            bendVec = bendFactor * gridTotal * (MathHelp.RotateVector(perpDir, -MathHelp.C_HALFPI));
            Vector2 startSprint = (startJointAnchor.DrawPos - startOldPos);
            Vector2 endSprint = (endJointAnchor.DrawPos - endOldPos);
            attachVec = startAttach * 0.5f * (startSprint + endSprint);
        }
        else
        {
            // Without one, only the start anchor's movement is carried: with startAttach 1 and the
            // anchor moved by (2,0), every point also moves by (2,0).
            attachVec = startAttach * (startJointAnchor.DrawPos - startOldPos);
        }

        for (int i = 0; i < pointMax; ++i)
        {
            Vector2 startPos = pointList[i];

            Vector2 sprintVec = pointList[i] - oldPointList[i] + gravVec;

            pointList[i] += sprintVec * damping;

            pointList[i] += attachVec;
            pointList[i] += bendVec;

            // The carried movement is added to the old position too, so it does not count as
            // velocity next step; bendVec is not, so the bend push accumulates as velocity.
            oldPointList[i] = startPos + attachVec;

            // BindJoint is skipped because Update sets its draw position after re-pinning point 0.
            if (tempJoint != BindJoint)
            {
                tempJoint.ExplicitSetDrawPos(pointList[i]);
            }

            tempJoint = (Joint)tempJoint.StartChild;
        }

        // Records the anchors' positions so the next step carries only new movement.
        startOldPos = startJointAnchor.DrawPos;
        if (endJointAnchor != null)
        {
            endOldPos = endJointAnchor.DrawPos;
        }
    }

    /// <summary>
    /// Writes the six joint ids, then the scalar settings, then a min, max and sign triple per
    /// point, in the order Load reads them back; pointMax itself is not written, as Load gets it by
    /// rebinding.
    /// </summary>
    public override void Save(FileStream fs, float version)
    {
        Joint.SaveId(fs,BindJoint,version);
        Joint.SaveId(fs,BindJointTwo,version);
        Joint.SaveId(fs, StartJointAnchor, version);
        Joint.SaveId(fs, EndJointAnchor, version);
        Joint.SaveId(fs, StartJointHeading, version);
        Joint.SaveId(fs, EndJointHeading, version);

        LowObj.AddTextLineFloat(fs, gravVec.X.ToString());
        LowObj.AddTextLineFloat(fs, gravVec.Y.ToString());
        AddTextLine(fs, pointLookForward.ToString());
        LowObj.AddTextLineFloat(fs, damping.ToString());
        LowObj.AddTextLineFloat(fs, startAttach.ToString());
        AddTextLine(fs, startHeadingNum.ToString());
        AddTextLine(fs, endHeadingNum.ToString());
        LowObj.AddTextLineFloat(fs, bendFactor.ToString());

        //indexed count stuff
        for (int i = 0; i < pointMax; ++i)
        {
            LowObj.AddTextLineFloat(fs, angleLimitMin[i].ToString());
            LowObj.AddTextLineFloat(fs, angleLimitMax[i].ToString());
            LowObj.AddTextLineFloat(fs, angleLimitSign[i].ToString());
        }
    }

    /// <summary>
    /// Ids below zero mean no joint and give null.
    /// </summary>
    AnimNode LoadJoint(int jointNum, Scene parentScene)
    {
        AnimNode foundNode = null;
        if (jointNum > -1)
        {
            parentScene.FindJoint(jointNum, ref foundNode);
        }
        return foundNode;
    }

    /// <summary>
    /// Bind runs before the scalar fields are read, so it rebuilds pointMax and the arrays from the
    /// joint chain, and the heading counts it sets are then overwritten from the stream. The number
    /// of limit triples read equals the rebuilt pointMax, so the stream stays aligned only if the
    /// chain has as many points as when it was saved.
    /// </summary>
    public void Load(ByteArray sr, float version, Scene parentScene, ContentManager contentMan)
    {
        int jointId = ReadInt(sr);
        AnimNode bindNode = LoadJoint(jointId, parentScene);
        jointId = ReadInt(sr);
        AnimNode bindNodeTwo = LoadJoint(jointId, parentScene);
        jointId = ReadInt(sr);
        AnimNode startAnchorNode = LoadJoint(jointId, parentScene);
        jointId = ReadInt(sr);
        AnimNode endAnchorNode = LoadJoint(jointId, parentScene);
        jointId = ReadInt(sr);
        AnimNode startHeadingNode = LoadJoint(jointId, parentScene);
        jointId = ReadInt(sr);
        AnimNode endHeadingNode = LoadJoint(jointId, parentScene);

        this.Bind((Joint)bindNode, (Joint)startAnchorNode, (Joint)startHeadingNode, (Joint)bindNodeTwo, (Joint)endAnchorNode, (Joint)endHeadingNode);

        gravVec = ReadVector2(sr);
        pointLookForward = ReadInt(sr);
        damping = ReadFloat(sr);
        startAttach = ReadFloat(sr);
        startHeadingNum = ReadInt(sr);
        endHeadingNum = ReadInt(sr);
        bendFactor = ReadFloat(sr);

        for (int i = 0; i < pointMax; ++i)
        {
            angleLimitMin[i] = ReadFloat(sr);
            angleLimitMax[i] = ReadFloat(sr);
            angleLimitSign[i] = ReadFloat(sr);
        }
    }

    /// <summary>
    /// Builds this chain on the joints each source joint refers to through copyJustMade, copying
    /// settings and every per-point array element by element instead of rebinding, so positions and
    /// velocities carry over unchanged. Those copies have to exist before this runs; a null source
    /// joint stays null.
    /// </summary>
    public void Duplicate(AnimNode node)
    {
        VerletNode sourceNode = (VerletNode)node;

        BindJoint = GetJointDup(sourceNode.BindJoint);
        StartJointAnchor = GetJointDup(sourceNode.StartJointAnchor);
        StartJointHeading = GetJointDup(sourceNode.StartJointHeading);
        BindJointTwo = GetJointDup(sourceNode.BindJointTwo);
        EndJointAnchor = GetJointDup(sourceNode.EndJointAnchor);
        EndJointHeading = GetJointDup(sourceNode.EndJointHeading);

        gravVec = sourceNode.gravVec;
        bendFactor = sourceNode.bendFactor;
        damping = sourceNode.damping;
        gravVec = sourceNode.gravVec;
        imposeAngleConstraints = sourceNode.imposeAngleConstraints;
        pointLookForward = sourceNode.pointLookForward;
        scale = sourceNode.scale;
        startAttach = sourceNode.startAttach;
        startHeadingNum = sourceNode.startHeadingNum;
        endHeadingNum = sourceNode.endHeadingNum;

        startOldPos = sourceNode.startOldPos;
        endOldPos = sourceNode.endOldPos;

        pointMax = sourceNode.pointMax;

        pointList = new Vector2[pointMax];
        oldPointList = new Vector2[pointMax];
        angleOffset = new float[pointMax];
        angleLimitMax = new float[pointMax];
        angleLimitMin = new float[pointMax];
        angleLimitSign = new float[pointMax];
        segmentLength = new float[pointMax];

        Joint tempJoint = BindJoint; // need to start out by updating the bind joint

        if (tempJoint != null)
        {
            for (int i = 0; i < pointMax; ++i)
            {
                pointList[i] = sourceNode.pointList[i];
                oldPointList[i] = sourceNode.oldPointList[i];
                tempJoint.SetVerletChain(this, i);
                Joint oldJoint = tempJoint;
                tempJoint = (Joint)tempJoint.StartChild;
                if (tempJoint != null)
                {
                    angleOffset[i] = sourceNode.angleOffset[i];
                    segmentLength[i] = sourceNode.segmentLength[i];
                }
                angleLimitMax[i] = sourceNode.angleLimitMax[i];
                angleLimitMin[i] = sourceNode.angleLimitMin[i];
                angleLimitSign[i] = sourceNode.angleLimitSign[i];
            }
        }
    }

    /// <summary>
    /// Unlike Duplicate, rebinds onto the scene joints whose ids match the source's, so points
    /// start from those joints' draw positions at rest and only settings and limits are copied. The
    /// limit loop reads this chain's pointMax entries from the source arrays, so the source needs
    /// at least as many points.
    /// </summary>
    public void Copy(Scene parentScene, AnimNode node)
    {
        VerletNode sourceNode = (VerletNode)node;
        Bind(GetJointCopy(sourceNode.BindJoint, parentScene), GetJointCopy(sourceNode.StartJointAnchor,
            parentScene), GetJointCopy(sourceNode.StartJointHeading, parentScene),
            GetJointCopy(sourceNode.BindJointTwo, parentScene), GetJointCopy(sourceNode.EndJointAnchor, 
            parentScene), GetJointCopy(sourceNode.EndJointHeading, parentScene));

        bendFactor = sourceNode.bendFactor;
        damping = sourceNode.damping;
        gravVec = sourceNode.gravVec;
        imposeAngleConstraints = sourceNode.imposeAngleConstraints;
        pointLookForward = sourceNode.pointLookForward;
        scale = sourceNode.scale;
        startAttach = sourceNode.startAttach;
        startHeadingNum = sourceNode.startHeadingNum;
        endHeadingNum = sourceNode.endHeadingNum;

        for (int i = 0; i < pointMax; ++i)
        {
            angleLimitMin[i] = sourceNode.angleLimitMin[i];
            angleLimitMax[i] = sourceNode.angleLimitMax[i];
            angleLimitSign[i] = sourceNode.angleLimitSign[i];
        }
    }

    Joint GetJointDup(Joint pjoint)
    {
        if (pjoint != null)
            return pjoint.copyJustMade;
        return null;
    }

    /// <summary>
    /// Looks the source joint's id up in parentScene; a null source gives null.
    /// </summary>
    Joint GetJointCopy(Joint pjoint, Scene parentScene)
    {
        if (pjoint != null)
        {
            AnimNode foundNode = null;
            parentScene.FindJoint(pjoint.id, ref foundNode);
            return (Joint)foundNode;
        }
        return null;
    }
}
