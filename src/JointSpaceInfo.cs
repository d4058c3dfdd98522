/*
 * Holds one joint's 2D transform and colour state (position, angle in radians, scale, RGB tint,
 * alpha) and combines these records during animation: it accumulates parent and joint offsets,
 * interpolates between keys and converts between stored values and channel units. It also writes
 * records as text and reads them back from a byte stream. Scratch records used by
 * AddAnimDataNoTransform live in the static jointStatics array, one slot per index, so InitStatics
 * must run before any animation sampling. Save and Load/LoadBlank share one field order and must
 * change together.
 */
using Microsoft.Xna.Framework;
using System.IO;
using Microsoft.Xna.Framework.Content;
using Microsoft.Xna.Framework.Graphics;

public class JointSpaceInfo
{
    /// <summary>
    /// Selects a field for the GetValue/SetValue family; DEPTH has no backing field, and MAX
    /// matches no case, so getters return 0 for it and setters ignore it.
    /// </summary>
    public enum InfoType
    {
        POSX,
        POSY,
        ANGLE,
        SCALEX,
        SCALEY,
        RED,
        GREEN,
        BLUE,
        ALPHA,
        DEPTH,
        MAX
    }

    static bool staticsInitted = false;
    public static void InitStatics()
    {
        // Makes InitStatics idempotent: later calls return early, so the arrays and zero record
        // already handed out are never replaced.
        if (staticsInitted)
        {
            return;
        }
        staticsInitted = true;
        jointStatics = new JointStatics[jointStaticsMax];
        for (int i = 0; i < jointStatics.Length; i++)
        {
            jointStatics[i] = new JointStatics(i);
        }

        // The cast picks the Joint constructor; a bare null would match all three single-argument
        // constructors and not compile.
        animChannelLoad_zeroInfo = new JointSpaceInfo((Joint)null);
    }

    public static JointSpaceInfo animChannelLoad_zeroInfo = null;
    public static JointStatics[] jointStatics = null;
    /// <summary>
    /// Evaluated once when the type initializes, giving one scratch slot for each value of
    /// maxThreads plus one; callers pass the slot as jointStaticIndex, which must lie in
    /// 0..maxThreads.
    /// </summary>
    static int jointStaticsMax = LowGame.maxThreads + 1;

    /// <summary>
    /// Channel units for scale, tint and alpha are 100 times the stored value: stored scale 1.0
    /// reads as 100, and SetValue(SCALEX, 50) stores 0.5.
    /// </summary>
    public static float UnityScale = 0.01f;
    public static float UnityScaleInverse = 100f;

    //DATA
    public Vector2 pos;
    public float angle;
    public Vector2 scale;
    public Vector3 tint;
    public float alpha;
    public Joint joint;
    /// <summary>
    /// Set to the id read by Load and to -1 by DefaultSet; Load does not resolve it into the joint
    /// field.
    /// </summary>
    public int loadedJointId;

    public JointSpaceInfo(Joint pJoint)
    {

        Set(pJoint);
    }

    public JointSpaceInfo(JointSpaceInfo info)
    {
        Set(info);
    }

    public JointSpaceInfo(AnimNode info)
    {
        Set(info);
    }

    // ## FOR CHANNELS ONLY
    public float GetValue(InfoType iType)
    {
        // Converts to channel units: position passes through, the angle goes from radians to
        // degrees (pi/2 gives 90), and scale, tint and alpha are multiplied by 100. DEPTH always
        // reads 100.
        switch (iType)
        {
            case InfoType.POSX: return (pos.X);
            case InfoType.POSY: return (pos.Y);
            case InfoType.ANGLE: return (MathHelper.ToDegrees(angle));
            case InfoType.SCALEX: return (scale.X * UnityScaleInverse);
            case InfoType.SCALEY: return (scale.Y * UnityScaleInverse);
            case InfoType.RED: return (tint.X * UnityScaleInverse);
            case InfoType.GREEN: return (tint.Y * UnityScaleInverse);
            case InfoType.BLUE: return (tint.Z * UnityScaleInverse);
            case InfoType.ALPHA: return (alpha * UnityScaleInverse);
            case InfoType.DEPTH: return (1 * UnityScaleInverse);
        }
        return 0;
    }

    public float GetValueNoScale(InfoType iType)
    {
        // Returns stored values with no unit conversion; DEPTH reads 1, matching GetValue's 100
        // divided back.
        switch (iType)
        {
            case InfoType.POSX: return (pos.X);
            case InfoType.POSY: return (pos.Y);
            case InfoType.ANGLE: return (angle);
            case InfoType.SCALEX: return (scale.X);
            case InfoType.SCALEY: return (scale.Y);
            case InfoType.RED: return (tint.X);
            case InfoType.GREEN: return (tint.Y);
            case InfoType.BLUE: return (tint.Z);
            case InfoType.ALPHA: return (alpha);
            case InfoType.DEPTH: return 1; 
        }
        return 0;
    }

    public void SetValue(InfoType iType, float newValue)
    {
        // Inverse of GetValue: SetValue(ANGLE, 180) stores pi and SetValue(ALPHA, 100) stores 1,
        // so values read by GetValue round-trip. DEPTH and MAX change nothing.
        switch (iType)
        {
            case InfoType.POSX: pos.X = newValue; break;
            case InfoType.POSY: pos.Y = newValue; break;
            case InfoType.ANGLE: angle = MathHelper.ToRadians(newValue); break;
            case InfoType.SCALEX: scale.X = newValue * UnityScale; break;
            case InfoType.SCALEY: scale.Y = newValue * UnityScale; break;
            case InfoType.RED: tint.X = newValue * UnityScale; break;
            case InfoType.GREEN: tint.Y = newValue * UnityScale; break;
            case InfoType.BLUE: tint.Z = newValue * UnityScale; break;
            case InfoType.ALPHA: alpha = newValue * UnityScale; break;
            default: break;
        }
    }

    public void SetValueNoScale(InfoType iType, float newValue)
    {
        switch (iType)
        {
            case InfoType.POSX: pos.X = newValue;  break;
            case InfoType.POSY: pos.Y = newValue; break;
            case InfoType.ANGLE: angle= newValue;  break;
            case InfoType.SCALEX: scale.X = newValue; break;
            case InfoType.SCALEY: scale.Y = newValue ; break;
            case InfoType.RED: tint.X = newValue;  break;
            case InfoType.GREEN: tint.Y = newValue;  break;
            case InfoType.BLUE: tint.Z = newValue;  break;
            case InfoType.ALPHA: alpha = newValue;  break;
            default: break;
        }
    }

    /// <summary>
    /// Scale one and zero tint and alpha form the identity for AddInfoNoTransform, which multiplies
    /// scale and adds everything else. A defaulted record added that way therefore leaves the
    /// target unchanged.
    /// </summary>
    public void DefaultSet()
    {
        loadedJointId = -1;
        joint = null;
        pos = Vector2.Zero;
        angle = 0;
        scale = Vector2.One;
        tint = Vector3.Zero;
        alpha = 0;
    }

    public void Set(AnimNode pNode)
    {
        // Copies only transform and colour; joint and loadedJointId keep their current values
        // unless pNode is null, in which case DefaultSet clears them.
        if (pNode != null)
        {
            pos = pNode.Pos;
            angle = pNode.Angle;
            scale = pNode.Scale;
            tint = pNode.Tint;
            alpha = pNode.Alpha;
        }
        else
        {
            DefaultSet();
        }
    }

    public void Set(JointSpaceInfo newInfo)
    {
        // Unlike the AnimNode overload, this also copies the joint reference, but not
        // loadedJointId.
        if (newInfo != null)
        {
            pos = newInfo.pos;
            angle = newInfo.angle;
            scale = newInfo.scale;
            tint = newInfo.tint;
            alpha = newInfo.alpha;
            joint = newInfo.joint;
        }
        else
        {
            DefaultSet();
        }
    }

    public void Lerp(JointSpaceInfo destInfo, float lerpValue)
    {
        // Interpolates each component in place, so a lerpValue of 0 keeps this record and 1 takes
        // destInfo. The angle is interpolated as a plain number with no wrap-around.
        pos.X = MathHelper.Lerp(pos.X, destInfo.pos.X, lerpValue);
        pos.Y = MathHelper.Lerp(pos.Y, destInfo.pos.Y, lerpValue);
        angle = MathHelper.Lerp(angle, destInfo.angle, lerpValue);
        scale.X = MathHelper.Lerp(scale.X, destInfo.scale.X, lerpValue);
        scale.Y = MathHelper.Lerp(scale.Y, destInfo.scale.Y, lerpValue);
        tint.X = MathHelper.Lerp(tint.X, destInfo.tint.X, lerpValue);
        tint.Y = MathHelper.Lerp(tint.Y, destInfo.tint.Y, lerpValue);
        tint.Z = MathHelper.Lerp(tint.Z, destInfo.tint.Z, lerpValue);
        alpha = MathHelper.Lerp(alpha, destInfo.alpha, lerpValue);
    }

    public void AddJointNoTransform(Joint pJoint)
    {
        // Position is added without rotation or scaling, scale multiplies, and all other fields
        // add.
        pos.X += pJoint.Pos.X;
        pos.Y += pJoint.Pos.Y;
        angle += pJoint.Angle;
        scale.X *= pJoint.Scale.X;
        scale.Y *= pJoint.Scale.Y;
        tint.X += pJoint.Tint.X;
        tint.Y += pJoint.Tint.Y;
        tint.Z += pJoint.Tint.Z;
        alpha += pJoint.Alpha;
    }

    public void AddInfoNew(Joint pJoint, JointSpaceInfo newInfo)
    {
        // The child offset is turned by the angle accumulated so far, before newInfo.angle is
        // added. For non-start joints it is then scaled per axis: with angle 0, scale (2,3) and
        // offset (10,0), pos gains (20,0).
        Vector2 rotatedVector = MathHelp.RotateVector(newInfo.pos, angle);
        if (pJoint.IsJointStart == false)
        {
            rotatedVector.X *= scale.X;
            rotatedVector.Y *= scale.Y;
            pos.X += rotatedVector.X;
            pos.Y += rotatedVector.Y;
        }
        else
        {
            pos.X += rotatedVector.X;
            pos.Y += rotatedVector.Y;
        }
        angle += newInfo.angle;
        scale.X *= newInfo.scale.X;
        scale.Y *= newInfo.scale.Y;
        tint.X += newInfo.tint.X;
        tint.Y += newInfo.tint.Y;
        tint.Z += newInfo.tint.Z;
        alpha += newInfo.alpha;
    }

    public void AddJoint(Joint pJoint)
    {
        if (pJoint != null)
        {
            // Rotation uses the angle before pJoint.Angle is added, so a joint's own rotation
            // affects only what is attached after it.
            Vector2 rotatedVector = MathHelp.RotateVector(pJoint.Pos, angle);
            if (pJoint.IsJointStart == false)
            {
                pos = ((scale * rotatedVector) + pos);
            }
            else
            {
                pos = rotatedVector + pos;
            }
            angle += pJoint.Angle;
            // Here scale is added, whereas AddInfoNew and AddInfoNoTransform multiply it. A null
            // joint leaves the record unchanged.
            scale += pJoint.Scale;
            tint += pJoint.Tint;
            alpha += pJoint.Alpha;
        }
    }

    public void SubInfo(JointSpaceInfo jInfo)
    {
        // Component-wise difference, including scale; joint and loadedJointId are untouched.
        pos -= jInfo.pos;
        angle -= jInfo.angle;
        scale -= jInfo.scale;
        tint -= jInfo.tint;
        alpha -= jInfo.alpha;
    }

    public void AddAnimDataNoTransform(Joint pJoint, float frameNum, float layeredFrameNum, AnimBlend animBlend, int jointStaticIndex)
    {
        // Samples the joint's channel lists into the per-slot scratch records and adds the result
        // onto this record. Nothing happens unless the joint has a reference-pose joint, and the
        // result is added only when the joint has no verlet chain or useAnimData is set.
        if (pJoint.refPoseJoint != null)
        {
            bool addLayering = false;
            if (pJoint.LayeredChannelList != null)
            {
                // Resets to identity first, so fields that GetInfo leaves unwritten add nothing.
                jointStatics[jointStaticIndex].addAnimData_layeredAddInfo.DefaultSet();
                addLayering = pJoint.LayeredChannelList.GetInfo(layeredFrameNum, ref jointStatics[jointStaticIndex].addAnimData_layeredAddInfo);
            }
            if (pJoint.ChannelList != null)
            {
                jointStatics[jointStaticIndex].addAnimData_addInfo.DefaultSet();
                pJoint.ChannelList.GetInfo(frameNum, ref jointStatics[jointStaticIndex].addAnimData_addInfo);
                if (animBlend != null && !animBlend.finished)
                {
                    if (pJoint.PrevChannelList != null)
                    {
                        jointStatics[jointStaticIndex].addAnimData_prevInfo.DefaultSet();
                        pJoint.PrevChannelList.GetInfo(animBlend.blendFrame, ref jointStatics[jointStaticIndex].addAnimData_prevInfo);
                        // The weight is 1 - BlendAmount, so BlendAmount 0 gives the previous
                        // animation's pose and 1 the current one; at 0.25 the result is 75%
                        // previous.
                        jointStatics[jointStaticIndex].addAnimData_addInfo.Lerp(jointStatics[jointStaticIndex].addAnimData_prevInfo, 1 - animBlend.BlendAmount());
                    }
                }
                // When layered data was found it is added instead of the base sample, and the base
                // (and any blend) computed above is not used.
                if (addLayering)
                {
                    if ((pJoint.VerletChain == null) || (pJoint.VerletChain != null && pJoint.useAnimData))
                    {
                        AddInfoNoTransform(jointStatics[jointStaticIndex].addAnimData_layeredAddInfo);
                    }
                }
                else
                {
                    if ((pJoint.VerletChain == null) || (pJoint.VerletChain != null && pJoint.useAnimData))
                    {
                        AddInfoNoTransform(jointStatics[jointStaticIndex].addAnimData_addInfo);
                    }
                }
            }
            else
            {
                if (addLayering)
                {
                    if ((pJoint.VerletChain == null) || (pJoint.VerletChain != null && pJoint.useAnimData))
                    {
                        AddInfoNoTransform(jointStatics[jointStaticIndex].addAnimData_layeredAddInfo);
                    }
                }
            }
        }
    }
   
    public void AddInfoNoTransform(JointSpaceInfo newInfo)
    {
        // Adds position, angle, tint and alpha and multiplies scale, so a DefaultSet record is a
        // no-op.
        pos.X += newInfo.pos.X;
        pos.Y += newInfo.pos.Y;
        angle += newInfo.angle;
        scale.X *= newInfo.scale.X;
        scale.Y *= newInfo.scale.Y;
        tint.X += newInfo.tint.X;
        tint.Y += newInfo.tint.Y;
        tint.Z += newInfo.tint.Z;
        alpha += newInfo.alpha;
    }

    public void Copy(JointSpaceInfo newInfo)
    {
        // Same copy as Set(JointSpaceInfo) but without the null check; a null argument throws.
        pos = newInfo.pos;
        angle = newInfo.angle;
        scale = newInfo.scale;
        tint = newInfo.tint;
        alpha = newInfo.alpha;
        joint = newInfo.joint;
    }

    public void BlendLerp(JointSpaceInfo jInfo, float blendAmount)
    {
        // Whole-vector version of Lerp with the same 0-to-1 meaning for blendAmount.
        pos = Vector2.Lerp(pos, jInfo.pos, blendAmount);
        angle = MathHelper.Lerp(angle, jInfo.angle, blendAmount);
        scale = Vector2.Lerp(scale, jInfo.scale, blendAmount);
        tint = Vector3.Lerp(tint, jInfo.tint, blendAmount);
        alpha = MathHelper.Lerp(alpha, jInfo.alpha, blendAmount);
    }

    private void SetHermiteBlend(ref float val, float nextVal, float currFrame, float nextFrame, Vector2 tanIn, Vector2 tanOut, float blendAmount)
    {
        // Treats the value as the 2D point (frame, value) and takes the Hermite curve at parameter
        // blendAmount, keeping only Y. The outgoing tangent applies at the current key and the
        // incoming tangent at the next key.
        Vector2 v1 = new Vector2(currFrame, val);
        Vector2 v2 = new Vector2(nextFrame, nextVal);
        Vector2 hermiteVal;
        Vector2.Hermite(ref v1, ref tanOut, ref v2, ref tanIn, blendAmount, out hermiteVal);
        val = hermiteVal.Y;
    }

    public void BlendHermite(JointSpaceInfo jInfo, float blendAmount, float currFrame, float nextFrame,  JointSpaceInfo tanInX, JointSpaceInfo tanInY, JointSpaceInfo tanOutX, JointSpaceInfo tanOutY)
    {
        // Each tangent argument supplies one coordinate: the ...X records give the frame part and
        // the ...Y records the value part of every field's tangent.
        SetHermiteBlend(ref pos.X, jInfo.pos.X, currFrame, nextFrame, new Vector2(tanInX.pos.X, tanInY.pos.X), new Vector2(tanOutX.pos.X, tanOutY.pos.X), blendAmount);
        SetHermiteBlend(ref pos.Y, jInfo.pos.Y, currFrame, nextFrame, new Vector2(tanInX.pos.Y, tanInY.pos.Y), new Vector2(tanOutX.pos.Y, tanOutY.pos.Y), blendAmount);

        SetHermiteBlend(ref angle, jInfo.angle, currFrame, nextFrame, new Vector2(tanInX.angle, tanInY.angle), new Vector2(tanOutX.angle, tanOutY.angle), blendAmount);

        SetHermiteBlend(ref scale.X, jInfo.scale.X, currFrame, nextFrame, new Vector2(tanInX.scale.X, tanInY.scale.X), new Vector2(tanOutX.scale.X, tanOutY.scale.X), blendAmount);
        SetHermiteBlend(ref scale.Y, jInfo.scale.Y, currFrame, nextFrame, new Vector2(tanInX.scale.Y, tanInY.scale.Y), new Vector2(tanOutX.scale.Y, tanOutY.scale.Y), blendAmount);

        SetHermiteBlend(ref tint.X, jInfo.tint.X, currFrame, nextFrame, new Vector2(tanInX.tint.X, tanInY.tint.X), new Vector2(tanOutX.tint.X, tanOutY.tint.X), blendAmount);
        SetHermiteBlend(ref tint.Y, jInfo.tint.Y, currFrame, nextFrame, new Vector2(tanInX.tint.Y, tanInY.tint.Y), new Vector2(tanOutX.tint.Y, tanOutY.tint.Y), blendAmount);
        SetHermiteBlend(ref tint.Z, jInfo.tint.Z, currFrame, nextFrame, new Vector2(tanInX.tint.Z, tanInY.tint.Z), new Vector2(tanOutX.tint.Z, tanOutY.tint.Z), blendAmount);

        SetHermiteBlend(ref alpha, jInfo.alpha, currFrame, nextFrame, new Vector2(tanInX.alpha, tanInY.alpha), new Vector2(tanOutX.alpha, tanOutY.alpha), blendAmount);
    }

    public void Save(FileStream fs, float version)
    {
        // Field order here must match Load and LoadBlank: angle, position, scale, tint, one fixed
        // value, alpha, then the joint id.
        LowObj.AddTextLineFloat(fs, angle.ToString());

        LowObj.AddTextLineFloat(fs, pos.X.ToString());
        LowObj.AddTextLineFloat(fs, pos.Y.ToString());
        LowObj.AddTextLineFloat(fs, scale.X.ToString());
        LowObj.AddTextLineFloat(fs, scale.Y.ToString());
        LowObj.AddTextLineFloat(fs, tint.X.ToString());
        LowObj.AddTextLineFloat(fs, tint.Y.ToString());
        LowObj.AddTextLineFloat(fs, tint.Z.ToString());
        // A fixed value written between tint and alpha; Load and LoadBlank read it and discard it.
        AnimNode.AddTextLine(fs, "1.0f");
        LowObj.AddTextLineFloat(fs, alpha.ToString());

        Joint.SaveId(fs, joint, version);
    }

    public void Load(ByteArray sr, float version, ContentManager contentMan)
    {
        // Reads in Save's order; the joint is recorded only as loadedJointId and is left for other
        // code to resolve.
        angle = AnimNode.ReadFloat(sr);

        float x = AnimNode.ReadFloat(sr);
        float y = AnimNode.ReadFloat(sr);
        pos = new Vector2(x, y);
        x = AnimNode.ReadFloat(sr);
        y = AnimNode.ReadFloat(sr);
        scale = new Vector2(x, y);
        x = AnimNode.ReadFloat(sr);
        y = AnimNode.ReadFloat(sr);
        float z = AnimNode.ReadFloat(sr);
        tint = new Vector3(x, y, z);
        AnimNode.ReadFloat(sr);

        alpha = AnimNode.ReadFloat(sr);
        loadedJointId = AnimNode.ReadInt(sr);
    }
    
    public static void LoadBlank(ByteArray sr, float version, ContentManager contentMan)
    {
        // Consumes the same ten floats and one int as Load without storing them, which skips one
        // record in the stream.
        AnimNode.ReadFloat(sr);

        AnimNode.ReadFloat(sr);
        AnimNode.ReadFloat(sr);
        AnimNode.ReadFloat(sr);
        AnimNode.ReadFloat(sr);
        AnimNode.ReadFloat(sr);
        AnimNode.ReadFloat(sr);
        AnimNode.ReadFloat(sr);
        AnimNode.ReadFloat(sr);

        AnimNode.ReadFloat(sr);
        AnimNode.ReadInt(sr);
    }
}
