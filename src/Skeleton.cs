/*
 * Keeps a 2D joint hierarchy and a separate list of Verlet chains, and poses, copies, debug-draws
 * and serializes them. Joints form a first-child/next-sibling tree rooted at JointStart. Each pose
 * pass seeds a scratch JointSpaceInfo from JointSpaceInfo.jointStatics[jointStaticIndex] and wraps
 * its recursion in RecursiveInfoIndex(0, ...) and FinishedRecursion. During that recursion each
 * joint passes a derived space to its children, while siblings share their parent's space.
 * Animated passes then step the Verlet list, and a joint's Verlet chain overrides the space its
 * children inherit. Copy, save and load walk the tree in one matching order and rebuild it by
 * attaching each sibling to its parent.
 */
using System;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Content;
using Microsoft.Xna.Framework.Graphics;
using System.IO;

/// <summary>
/// The joint tree hangs off the inherited start child, and the Verlet chains hang off verletNodes.
/// Reference-pose channel lists are bound onto joints by parallel walks over two skeletons.
/// </summary>
public class Skeleton : AnimNode
{
    /// <summary>
    /// Message passed to ASSERT by GetJoint when no joint in the tree carries the requested id.
    /// </summary>
    private static string assertBadJointId = "Can't find joint of id: ";
    /// <summary>
    /// Message passed to ASSERT by ReprocessJoint when FindVerletChain returns null for the joint.
    /// </summary>
    private static string assertBadJointNode = "vNode not found for joint, id: ";
    /// <summary>
    /// Message passed to ASSERT by FindVerletChain when it is called with a null joint.
    /// </summary>
    private static string assertJointNotNull = "joint was null.";

    /// <summary>
    /// Stays null until MakeJointStartCopy runs while a start joint exists; it is not linked into
    /// the tree.
    /// </summary>
    public Joint jointStartCopy;        // joint start, because reference pose can be a different sized skeleton, go with this...
    public Joint JointStart
    { 
        // The getter casts the inherited StartChild, so any node stored there must be a Joint.
        get { return (Joint)StartChild; }   // inefficient...
        set
        {
            // Marks the incoming joint as a root before it is stored; a null value skips the flag
            // and, on an empty skeleton, goes through Child.
            if (value != null)
                value.IsJointStart = true;
            // The first assignment goes through Child, and later ones only replace the startChild
            // field, as the trailing comments note.
            if (startChild == null)
                Child = value;      // set parent too...
            else
                startChild = value; // no parent..
        }
    }
    /// <summary>
    /// Head of a singly linked list walked through Next; AddVerletNode appends to its end and
    /// CheckVerletUnbind may advance it.
    /// </summary>
    protected VerletNode verletNodes;       // verlet nodes are not in draw tree
    public VerletNode VerletNodes
    {
        get { return verletNodes; }
    }

    /// <summary>
    /// Frame numbers recorded by UpdateTree or by the setters below, and replayed by RefreshSkel;
    /// both start at 1 until one of those runs.
    /// </summary>
    private float lastUpdateTreeFrameNum = 1.0f;
    private float lastUpdateTreeLayeredFrameNum = 1.0f;
    public float LastUpdateTreeFrameNum
    {
        set { lastUpdateTreeFrameNum = value; }
    }
    public float LastUpdateTreeLayeredFrameNum
    {
        set { lastUpdateTreeLayeredFrameNum = value; }
    }

    public Skeleton(string nodeName)
        : base(nodeName)
    {
        // Joint.nodeIdNum is static, so building any Skeleton restarts the counter that AddJoint
        // uses for default joint names, for every skeleton.
        Joint.nodeIdNum = 0;
    }

    public void MakeJointStartCopy()
    {
        Joint sjoint = (Joint)startChild;
        if (sjoint != null)
        {
            // Builds a separate joint from the start joint's draw node and position, then Copy
            // fills in the rest from it.
            jointStartCopy = new Joint(sjoint.DrawNode, sjoint.Pos, "jointStartCopy");     // only need transforms and animation channellist!
            jointStartCopy.Copy(sjoint);
        }
    }

    /// <summary>
    /// Each added joint after the first becomes a child of the currently selected node, or of the
    /// start joint when nothing is selected.
    /// </summary>
    public Joint AddJoint(Scene drawNode, Vector2 startPos)
    {
        Joint newJoint = new Joint(drawNode, startPos, "Joint" + Joint.nodeIdNum);
        // On an empty skeleton the new joint becomes the root, and selection is not consulted.
        if (JointStart == null)
        {
            JointStart = newJoint;
            return newJoint;
        }

        AnimNode selectNode = null;
        // Searches the whole tree from the root; selectNode stays null when no node reports itself
        // selected.
        AnimNode.RecursiveFindSelected(JointStart, ref selectNode);

        // font click select
        if (selectNode != null)
        {
            selectNode.Child = newJoint;
        }
        // font click unselect
        else
        {
            JointStart.Child = newJoint;
        }

        return newJoint;
    }

    /// <summary>
    /// Creates a node owned by this skeleton and appends it to the Verlet list, so list order is
    /// creation order.
    /// </summary>
    public VerletNode AddVerletNode()
    {
        VerletNode newVNode = new VerletNode("vNode", this);

        if (verletNodes == null)
        {
            verletNodes = newVNode;
            // Only the head node gets this skeleton as Parent; later nodes are linked through
            // SetNextDirect on the current tail.
            verletNodes.Parent = this;
        }
        else
        {
            AnimNode end = AnimNode.RecursiveFindNextEnd(verletNodes);
            end.SetNextDirect(newVNode);
        }

        return newVNode;
    }

    // recurse state: startJoint, addTo/prevJoint, oldJoint, startChild?
    private void RecursiveCopyJoint(ref Joint startJoint, Joint sourceJoint, Joint addTo, Joint oldJoint, bool parentStartChild)
    {
        // Clones a joint and its subtree onto startJoint. addTo is the parent that the clone
        // attaches to, and oldJoint is the clone made one call earlier. parentStartChild tells
        // whether this call came from a StartChild link.
        Joint joint = new Joint(ParentScene, Vector2.Zero, String.Empty);
        joint.Copy(sourceJoint);
        // Copy alters the id, so the source id is restored here; GetJoint and the id searches on
        // the copy depend on ids matching the source.
        joint.id = sourceJoint.id;       // Copy changed id.. keep id for lookup
        bool addedStartJoint = false;
        // The first call has no root yet, so its clone becomes the root and its own parent-to-be.
        // The root's Next chain is never followed.
        if (startJoint == null)
        {
            addedStartJoint = true;
            startJoint = joint;
            addTo = joint;
        }
        else
        {
            // A StartChild call switches the parent to the joint just cloned, while a Next call
            // keeps the sibling's parent. For example, if R has child A and A has sibling B, both
            // A and B end up as children of the clone of R.
            if (parentStartChild && oldJoint != null)
                addTo = oldJoint;
            addTo.SetChildDirect(joint);    // just set it!
        }

        bool hasStartChild = sourceJoint.StartChild != null;
        bool hasNext = sourceJoint.Next != null;

        // child then next, where next can turn into a child... parent/child branching!
        // do next last so it doesn't recurse down branches instead of back along the tree
        // don't do the next if we added a startChild
        if (!addedStartJoint && hasNext)
        {
            oldJoint = joint;
            // Passes parentStartChild false, so the sibling attaches to the same parent as this
            // joint rather than under it.
            RecursiveCopyJoint(ref startJoint, (Joint)sourceJoint.Next, addTo, oldJoint, false);
        }
        if (hasStartChild)
        {
            oldJoint = joint;
            // Passes true with oldJoint set to this clone, so the first child and its siblings
            // attach beneath it.
            RecursiveCopyJoint(ref startJoint, (Joint)sourceJoint.StartChild, addTo, oldJoint, true);
        }
    }

    /// <summary>
    /// Replaces this skeleton's tree with a clone of sourceSkel's tree, or with null when the
    /// source is empty. It then poses the clone once at frame 0 with a zero time step.
    /// </summary>
    public void CopySkel(Skeleton sourceSkel, int jointStaticIndex)
    {
        Joint jointStart = null;
        Joint addTo = null;
        if (sourceSkel.JointStart != null)
        {
            RecursiveCopyJoint(ref jointStart, sourceSkel.JointStart, addTo, null, false);
        }
        JointStart = jointStart;

        UpdateTreeEditor(0f, 0f, jointStaticIndex);
    }

    public void CopyVerlet(Skeleton sourceSkel)
    {
        // Adds one new Verlet node for each node in the source list, in source order, and copies
        // each one against this skeleton's scene.
        for (VerletNode vNode = sourceSkel.verletNodes; vNode != null; vNode = (VerletNode)vNode.Next)
        {
            VerletNode newVNode = AddVerletNode();
            newVNode.Copy(ParentScene, vNode);
        }
    }

    /// <summary>
    /// Walks the skeleton and the channel list in lockstep along Next and StartChild links,
    /// stopping on a branch once either side runs out. refJoint is stepped along the same links.
    /// </summary>
    public void RecursiveConnectToRefChannels(Joint refJoint, AnimChannelList clist, Joint skelJoint)
    {
        skelJoint.refPoseJoint = refJoint;
        
        // The current list is moved to PrevChannelList before clist replaces it, so a second
        // connect overwrites what the first one saved.
        skelJoint.PrevChannelList = skelJoint.ChannelList;
        skelJoint.ChannelList = clist;
        
        if (skelJoint.Next != null && clist.Next != null)
        {
            RecursiveConnectToRefChannels((Joint)refJoint.Next, clist.Next, (Joint)skelJoint.Next);
        }
        if (skelJoint.StartChild != null && clist.StartChild != null)
        {
            RecursiveConnectToRefChannels((Joint)refJoint.StartChild, clist.StartChild, (Joint)skelJoint.StartChild);
        }
    }

    public void ConnectToRefChannels(Skeleton refPose, AnimChannelList clist)
    {
        if (refPose.JointStart != null)
        {
            RecursiveConnectToRefChannels(refPose.JointStart, clist, JointStart);
        }
    }

    /// <summary>
    /// Sets LayeredChannelList on every joint reached. Unlike the non-layered walk, it only checks
    /// the skeleton's links, so clist and refJoint must have at least the same shape.
    /// </summary>
    public void RecursiveConnectLayeredToRefChannels(Joint refJoint, AnimChannelList clist, Joint skelJoint)
    {
        skelJoint.LayeredChannelList = clist;
        if (skelJoint.Next != null)
        {
            RecursiveConnectLayeredToRefChannels((Joint)refJoint.Next, clist.Next, (Joint)skelJoint.Next);
        }
        if (skelJoint.StartChild != null)
        {
            RecursiveConnectLayeredToRefChannels((Joint)refJoint.StartChild, clist.StartChild, (Joint)skelJoint.StartChild);
        }
    }

    public void ConnectLayeredToRefChannels(Skeleton refPose, AnimChannelList clist)
    {
        if (refPose.JointStart != null)
        {
            RecursiveConnectLayeredToRefChannels(refPose.JointStart, clist, JointStart);
        }
    }

    /// <summary>
    /// Clears the reference joint and both channel lists on every joint reached, walking the
    /// reference tree in step with the skeleton.
    /// </summary>
    public void RecursiveDisconnectRefChannels(Joint refJoint, Joint skelJoint)
    {
        skelJoint.refPoseJoint = null;
        skelJoint.PrevChannelList = null;
        skelJoint.ChannelList = null;
        if (skelJoint.Next != null)
        {
            RecursiveDisconnectRefChannels((Joint)refJoint.Next, (Joint)skelJoint.Next);
        }
        if (skelJoint.StartChild != null)
        {
            RecursiveDisconnectRefChannels((Joint)refJoint.StartChild, (Joint)skelJoint.StartChild);
        }
    }

    public void DisconnectRefChannels(Skeleton refPose)
    {
        if (refPose.JointStart != null)
        {
            RecursiveDisconnectRefChannels(refPose.JointStart, JointStart);
        }
    }

    /// <summary>
    /// Clears only LayeredChannelList, following the skeleton's links while refJoint is advanced in
    /// step.
    /// </summary>
    public void RecursiveDisconnectLayeredToRefChannels(Joint refJoint, Joint skelJoint)
    {
        skelJoint.LayeredChannelList = null;
        if (skelJoint.Next != null)
        {
            RecursiveDisconnectLayeredToRefChannels((Joint)refJoint.Next, (Joint)skelJoint.Next);
        }
        if (skelJoint.StartChild != null)
        {
            RecursiveDisconnectLayeredToRefChannels((Joint)refJoint.StartChild, (Joint)skelJoint.StartChild);
        }
    }

    public void DisconnectLayeredToRefChannels(Skeleton refPose)
    {
        if (refPose.JointStart != null)
        {
            RecursiveDisconnectLayeredToRefChannels(refPose.JointStart, JointStart);
        }
    }

    // don't set alpha for draw because it is done like scale:
    // child scale1 = mod( child scale1, draw scale)

    private static void RecursiveDrawInfoSet(Joint joint, Vector2 addPos, float addAngle, Vector2 addScale, float addAlpha)
    {
        // Adds the same offsets to every joint in the tree. The angle is converted to degrees
        // before addAngle is added, so addAngle is in degrees; for example, a stored angle of π/2
        // with addAngle 10 is set as 100.
        if (joint != null)
        {
            joint.drawInfo.SetValueNoScale(JointSpaceInfo.InfoType.POSX, joint.drawInfo.pos.X + addPos.X);
            joint.drawInfo.SetValueNoScale(JointSpaceInfo.InfoType.POSY, joint.drawInfo.pos.Y + addPos.Y);
            // Angle alone goes through SetValue; position, scale and alpha use SetValueNoScale.
            joint.drawInfo.SetValue(JointSpaceInfo.InfoType.ANGLE, MathHelper.ToDegrees(joint.drawInfo.angle) + addAngle);
            joint.drawInfo.SetValueNoScale(JointSpaceInfo.InfoType.SCALEX, joint.drawInfo.scale.X + addScale.X);
            joint.drawInfo.SetValueNoScale(JointSpaceInfo.InfoType.SCALEY, joint.drawInfo.scale.Y + addScale.Y);
            joint.drawInfo.SetValueNoScale(JointSpaceInfo.InfoType.ALPHA, joint.drawInfo.alpha + addAlpha);

            // Children are handled before siblings, and a null joint ends that branch.
            if (joint.StartChild != null)
                RecursiveDrawInfoSet((Joint)joint.StartChild, addPos, addAngle, addScale, addAlpha);
            if (joint.Next != null)
                RecursiveDrawInfoSet((Joint)joint.Next, addPos, addAngle, addScale, addAlpha);
        }
    }

    public void DrawInfoSet(Vector2 addPos, float addAngle, Vector2 addScale, float addAlpha)
    {
        RecursiveDrawInfoSet(JointStart, addPos, addAngle, addScale, addAlpha);
    }

    /// <summary>
    /// Callback used by CopyZeroSkel for each node; the cast assumes every node reached is a Joint.
    /// </summary>
    public void CallbackZeroSkel(AnimNode node)
    {
        Joint joint = (Joint)node;
        joint.ZeroOut();
    }

    public void CopyZeroSkel()
    {
        // Applies ZeroOut to the joints reached by RecursiveCall from the root.
        AnimNode.RecursiveCall(JointStart, CallbackZeroSkel);
    }

    // find specific joint (usually for refPose)
    public Joint GetJoint(int findId)
    {
        AnimNode outJoint = null;
        // Searches the tree by id; outJoint stays null when no joint matches, and ASSERT then
        // reports it.
        AnimNode.RecursiveFindNodeById(JointStart, findId, ref outJoint);
        ASSERT(outJoint != null, assertBadJointId);
        return (Joint)outJoint;
    }

    public Joint GetClosestJoint(Vector2 testPos)
    {
        AnimNode joint = null;
        // Starts from float.MaxValue, so any joint that is checked can replace it as the nearest
        // one.
        float closeDistSqrd = float.MaxValue;
        AnimNode.RecursiveFindClosestById(JointStart, testPos, ref closeDistSqrd, ref joint);
        return (Joint)joint;
    }

    /// <summary>
    /// Returns the joint's own VerletChain when set. Otherwise it returns the first list node that
    /// uses the joint as its start or end anchor, and null when none does.
    /// </summary>
    private VerletNode FindVerletChain(Joint involvedJoint)
    {
        ASSERT(involvedJoint != null, assertJointNotNull);

        // can be optimized, vNode could be stored in joint..
        if (involvedJoint.VerletChain != null)
            return involvedJoint.VerletChain;

        for (VerletNode vNode = verletNodes; vNode != null; vNode = (VerletNode)vNode.Next)
        {
            if (vNode.StartJointAnchor == involvedJoint)
                return vNode;
            if (vNode.EndJointAnchor == involvedJoint)
                return vNode;
        }
        return null;
    }

    /// <summary>
    /// Re-poses one joint's subtree after its draw position has been moved directly, then steps the
    /// joint's Verlet chain once. A positive lengthCap first pulls the joint back toward the
    /// chain's bind joint.
    /// </summary>
    public void ReprocessJoint(Joint joint, float timeStep, float lengthCap, int jointStaticIndex, float currFrameNum, float currLayeredNum)
    {
        VerletNode vNode = FindVerletChain(joint);
        ASSERT(vNode != null, assertBadJointNode);

        // force dist to be nearer than length cap
        if (lengthCap > 0.0f)
        {
            // The cap is a fraction of the chain length. For example, lengthCap 0.5 and total
            // length 100 give capDist 50; a difference of (60,80) has length 100, so it is scaled
            // to (30,40) from the bind joint.
            float capDist = lengthCap * vNode.GetTotalLength();
            Vector2 diff = joint.drawInfo.pos - vNode.BindJoint.drawInfo.pos;
            float diffLen = diff.Length();
            if (diffLen > capDist)
            {
                diffLen = capDist;
                // Only reached when diffLen exceeds capDist, which is positive here, so the vector
                // being normalized is not zero length.
                diff.Normalize();
                diff *= diffLen;
                joint.drawInfo.pos = diff + vNode.BindJoint.drawInfo.pos;
            }
        }


        // The joint's current draw info becomes the parent space for its children, instead of a
        // space derived from animation.
        JointSpaceInfo.jointStatics[jointStaticIndex].reprocessJoint_jInfo.Set(joint.drawInfo);
        // useAnimData is off only while the subtree is recomputed and is switched back on at the
        // end of the method.
        joint.useAnimData = false;
        if (joint.StartChild != null)
        {
            JointSpaceInfo.jointStatics[jointStaticIndex].RecursiveInfoIndex(0, jointStaticIndex);
            // Only the children are re-posed, starting from StartChild; the joint keeps the
            // position set above.
            RecursivePosUpdateAnim((Joint)joint.StartChild, JointSpaceInfo.jointStatics[jointStaticIndex].reprocessJoint_jInfo, currFrameNum, currLayeredNum, null, jointStaticIndex);
            JointSpaceInfo.jointStatics[jointStaticIndex].FinishedRecursion(jointStaticIndex);
        }

        if (vNode != null)
        {
            vNode.Update(timeStep);
            // Marks the chain as already stepped this time, after this one manual Update.
            vNode.NormalUpdate = false;
        }
        joint.useAnimData = true;
    }

    /// <summary>
    /// Same subtree re-pose as the overload above, without the length cap and without stepping a
    /// Verlet chain; it uses its own scratch info slot.
    /// </summary>
    public void ReprocessJoint(Joint joint, int jointStaticIndex, float currFrameNum, float currLayeredNum)
    {
        JointSpaceInfo.jointStatics[jointStaticIndex].reprocessJointSmall_jInfo.Set(joint.drawInfo);
        joint.useAnimData = false;
        if (joint.StartChild != null)
        {
            JointSpaceInfo.jointStatics[jointStaticIndex].RecursiveInfoIndex(0, jointStaticIndex);
            RecursivePosUpdateAnim((Joint)joint.StartChild, JointSpaceInfo.jointStatics[jointStaticIndex].reprocessJointSmall_jInfo, currFrameNum, currLayeredNum, null, jointStaticIndex);
            JointSpaceInfo.jointStatics[jointStaticIndex].FinishedRecursion(jointStaticIndex);
        }
        joint.useAnimData = true;
    }

    private static void RecursivePosUpdateRefPose(Joint drawNode, JointSpaceInfo jInfo, float frameNum, int jointStaticIndex)
    {
        // Leaf joints skip straight to their own update. Other joints handle their child subtree,
        // then their siblings, and update themselves last.
        if (drawNode.StartChild != null || drawNode.Next != null)      // there is a joint above
        {
            if (drawNode.StartChild != null)  // recurse downward
            {
                // Allocates the child-level space from the parent's space, so each depth has its
                // own info.
                JointSpaceInfo newJInfo = JointSpaceInfo.jointStatics[jointStaticIndex].AllocateRecursivePosUpdateInfoArray(jInfo, jointStaticIndex);

                if (drawNode.refPoseJoint != null)
                {
                    // Joints bound to a reference pose take their child space from the reference
                    // animation at frameNum. Other joints add their own transform through
                    // AddJoint.
                    drawNode.UpdateInfoFromAnimRefPose(newJInfo, frameNum, jointStaticIndex);
                }
                else
                {
                    newJInfo.AddJoint(drawNode);
                }

                RecursivePosUpdateRefPose((Joint)drawNode.StartChild, newJInfo, frameNum, jointStaticIndex);
            }

            if (drawNode.Next != null)
                RecursivePosUpdateRefPose((Joint)drawNode.Next, jInfo, frameNum, jointStaticIndex);
        }

        drawNode.PosUpdateRefPose(jInfo, frameNum, jointStaticIndex);
    }

    public void UpdateTreeRefPose(float frameNum, float timeStep, int jointStaticIndex)
    {
        if (JointStart != null)
        {
            // The root pass starts from a default space, with no scene offset applied.
            JointSpaceInfo.jointStatics[jointStaticIndex].updateTreeRefPose_jInfo.DefaultSet();
            JointSpaceInfo.jointStatics[jointStaticIndex].RecursiveInfoIndex(0, jointStaticIndex);
            RecursivePosUpdateRefPose(JointStart, JointSpaceInfo.jointStatics[jointStaticIndex].updateTreeRefPose_jInfo, frameNum, jointStaticIndex);
            JointSpaceInfo.jointStatics[jointStaticIndex].FinishedRecursion(jointStaticIndex);
        }
    }

    /// <summary>
    /// Poses a joint subtree from animation. Each joint derives its children's space from its
    /// channels at frameNum and layeredFrameNum and the optional blend. The joint itself is updated
    /// last, in jInfo.
    /// </summary>
    private static void RecursivePosUpdateAnim(Joint drawNode, JointSpaceInfo jInfo, float frameNum, float layeredFrameNum, AnimBlend animBlend, int jointStaticIndex)
    {
        if (drawNode.StartChild != null || drawNode.Next != null)      // there is a joint above
        {
            if (drawNode.StartChild != null)  // recurse downward
            {
                JointSpaceInfo newJInfo = JointSpaceInfo.jointStatics[jointStaticIndex].AllocateRecursivePosUpdateInfoArray(jInfo, jointStaticIndex);

                // Update with animation
                drawNode.UpdateInfoFromAnim(newJInfo, frameNum, layeredFrameNum, animBlend, jointStaticIndex);

                // A Verlet-driven joint lets the chain set its draw info, and its children then
                // inherit the joint's DrawPos and Angle instead of the animated values.
                if (drawNode.VerletChain != null)
                {
                    drawNode.VerletChain.UpdateDrawInfo(drawNode);
                    newJInfo.pos = drawNode.DrawPos;
                    newJInfo.angle = drawNode.Angle;
                }

                RecursivePosUpdateAnim((Joint)drawNode.StartChild, newJInfo, frameNum, layeredFrameNum, animBlend, jointStaticIndex);
            }

            if (drawNode.Next != null)
                RecursivePosUpdateAnim((Joint)drawNode.Next, jInfo, frameNum, layeredFrameNum, animBlend, jointStaticIndex);
        }

        drawNode.PosUpdateAnim(jInfo, frameNum, layeredFrameNum, animBlend, jointStaticIndex);
    }

    /// <summary>
    /// Runs a Verlet unbind check for delJoint, its descendants, and every joint reached through
    /// Next from it.
    /// </summary>
    public void CheckVerletParentDelete(Joint delJoint)
    {
        CheckVerletUnbind(delJoint);
        if (delJoint.StartChild != null)
            CheckVerletParentDelete((Joint)delJoint.StartChild);
        if (delJoint.Next != null)
            CheckVerletParentDelete((Joint)delJoint.Next);
    }

    /// <summary>
    /// Scans the list until a node's CheckUnbind reports true, so at most one node is handled per
    /// call. If that node is the head, the head moves to the following node, or to null.
    /// </summary>
    public void CheckVerletUnbind(Joint delJoint)
    {
        VerletNode vNode = verletNodes;
        if (vNode != null)
        {
            // next always holds the node after vNode; the head-removal branch needs it once the
            // loop stops.
            VerletNode next = (VerletNode)vNode.Next;
            bool found = false;
            while (vNode != null && !found)
            {
                found |= vNode.CheckUnbind(delJoint);
                if (!found)
                {
                    vNode = (VerletNode)vNode.Next;
                    if (vNode != null)
                        next = (VerletNode)vNode.Next;
                }
            }

            if (found)
            {
                // Only a match at the head changes verletNodes here. For example, with list A then
                // B and A matching, the head becomes B.
                if (vNode == verletNodes)
                {// first vNode
                    if (next != null)
                    {
                        verletNodes = next;
                    }
                    else
                    {
                        verletNodes = null;
                    }
                }
            }
        }
    }

    public void UpdateVerlet(float timeStep)
    {
        for (VerletNode vNode = verletNodes; vNode != null; vNode = (VerletNode)vNode.Next)
        {
            vNode.Update(timeStep);
        }
    }

    /// <summary>
    /// Moves every chain to its own bind joint's draw position; each node's BindJoint is used, so
    /// it is expected to be non-null.
    /// </summary>
    public void SnapVerletToBindJoints()
    {
        for (VerletNode vNode = verletNodes; vNode != null; vNode = (VerletNode)vNode.Next)
        {
            vNode.Snap(vNode.BindJoint.DrawPos);
        }
    }

    public void SnapVerlet(Vector2 newPos)
    {
        for (VerletNode vNode = verletNodes; vNode != null; vNode = (VerletNode)vNode.Next)
        {
            vNode.Snap(newPos);
        }
    }

    public void VerletRemoveVelocity()
    {
        for (VerletNode vNode = verletNodes; vNode != null; vNode = (VerletNode)vNode.Next)
        {
            vNode.RemoveVelocity();
        }
    }

    public void VerletForceUpdate(int updateNum, float timeStep)
    {
        for (VerletNode vNode = verletNodes; vNode != null; vNode = (VerletNode)vNode.Next)
        {
            vNode.ForceUpdate(updateNum, timeStep);
        }
    }

    public void ForceBendFixup(int bigBendloopNum, int recoverLoopNum, float timeStep)
    {
        for (VerletNode vNode = verletNodes; vNode != null; vNode = (VerletNode)vNode.Next)
        {
            vNode.ForceBendFixup(bigBendloopNum, recoverLoopNum, timeStep);
        }
    }
    
    // editor04 update: don't rely on scene update, in tbox allow manually update of trees...
    public void UpdateTreeEditor(float frameNum, float timeStep, int jointStaticIndex)
    {
        // Poses the tree with no layered frame and no blend, for editor use. Scene position, angle
        // and scale are used as the root space when a parent scene exists, and the default space
        // otherwise. Verlet chains are stepped afterwards.
        if (JointStart != null)
        {
            JointSpaceInfo.jointStatics[jointStaticIndex].updateTreeEditor_jInfo.DefaultSet();
            
            // use scene parent space
            if (ParentScene != null)
            {
                JointSpaceInfo.jointStatics[jointStaticIndex].updateTreeEditor_jInfo.pos = ParentScene.Pos;
                JointSpaceInfo.jointStatics[jointStaticIndex].updateTreeEditor_jInfo.angle = ParentScene.Angle;
                JointSpaceInfo.jointStatics[jointStaticIndex].updateTreeEditor_jInfo.scale = ParentScene.Scale;
            }

            JointSpaceInfo.jointStatics[jointStaticIndex].RecursiveInfoIndex(0, jointStaticIndex);
            // Passes layered frame 0 and a null blend, so only the base channels at frameNum drive
            // the pose.
            RecursivePosUpdateAnim(JointStart, JointSpaceInfo.jointStatics[jointStaticIndex].updateTreeEditor_jInfo, frameNum, 0.0f, null, jointStaticIndex);
            JointSpaceInfo.jointStatics[jointStaticIndex].FinishedRecursion(jointStaticIndex);

            UpdateVerlet(timeStep);
        }
    }

    /// <summary>
    /// Re-poses the tree with the frame numbers recorded by the last UpdateTree or the setters,
    /// without a blend and without stepping Verlet chains.
    /// </summary>
    public void RefreshSkel(int jointStaticIndex)
    {
        if (JointStart != null)
        {
            // Unlike UpdateTreeEditor, this takes ParentScene without a null check.
            JointSpaceInfo.jointStatics[jointStaticIndex].refreshSkel_jInfo.Set(ParentScene);
            JointSpaceInfo.jointStatics[jointStaticIndex].RecursiveInfoIndex(0, jointStaticIndex);
            RecursivePosUpdateAnim(JointStart, JointSpaceInfo.jointStatics[jointStaticIndex].refreshSkel_jInfo, lastUpdateTreeFrameNum, lastUpdateTreeLayeredFrameNum, null, jointStaticIndex);
            JointSpaceInfo.jointStatics[jointStaticIndex].FinishedRecursion(jointStaticIndex);
        }
    }

    public void UpdateTree(float frameNum, float layeredFrameNum, float timeStep, AnimBlend animBlend, int jointStaticIndex)
    {
        if (JointStart != null)
        {
            // Records the frame numbers before posing so that a later RefreshSkel repeats this
            // pose.
            lastUpdateTreeFrameNum = frameNum;
            lastUpdateTreeLayeredFrameNum = layeredFrameNum;
            JointSpaceInfo.jointStatics[jointStaticIndex].updateTree_jInfo.Set(ParentScene);
            JointSpaceInfo.jointStatics[jointStaticIndex].RecursiveInfoIndex(0, jointStaticIndex);
            RecursivePosUpdateAnim(JointStart, JointSpaceInfo.jointStatics[jointStaticIndex].updateTree_jInfo, frameNum, layeredFrameNum, animBlend, jointStaticIndex);
            JointSpaceInfo.jointStatics[jointStaticIndex].FinishedRecursion(jointStaticIndex);

            // Verlet chains are stepped after the joints are posed, so they read this frame's
            // joint positions.
            UpdateVerlet(timeStep);
        }
    }

    public static void RecurseDebugDraw(Joint drawNode, DebugDraw ddraw, Vector3 useColor, bool drawShadow, bool drawSelected)
    {
        if (drawNode.StartChild != null || drawNode.Next != null)  // there is a joint above
        {
            // In shadow mode a Verlet-driven joint hides its subtree and draws without axes.
            // Siblings are still drawn, and so are children when DrawOn is set.
            bool drawNextJoint = drawNode.VerletChain == null || !drawShadow;

            if (drawNode.StartChild != null && drawNode.DrawOn && drawNextJoint)
                RecurseDebugDraw((Joint)drawNode.StartChild, ddraw, useColor, drawShadow, drawSelected);
            if (drawNode.Next != null )
                RecurseDebugDraw((Joint)drawNode.Next, ddraw, useColor, drawShadow, drawSelected);
        }

        bool drawWithAxis = drawNode.VerletChain == null || !drawShadow;

        // The joint draws after its children and siblings, so it is drawn over them.
        drawNode.DebugDraw(ddraw, useColor, drawSelected, drawWithAxis);
    }

    /// <summary>
    /// Game-view variant: children are drawn whenever DrawOn is set, and every joint is drawn with
    /// axes and the selected flag set.
    /// </summary>
    public static void RecurseDebugDrawGame(Joint drawNode, DebugDraw ddraw, Vector3 useColor)
    {
        if (drawNode.StartChild != null || drawNode.Next != null)  // there is a joint above
        {
            bool drawNextJoint = true;

            if (drawNode.StartChild != null && drawNode.DrawOn && drawNextJoint)
                RecurseDebugDrawGame((Joint)drawNode.StartChild, ddraw, useColor);
            if (drawNode.Next != null)
                RecurseDebugDrawGame((Joint)drawNode.Next, ddraw, useColor);
        }


        bool drawWithAxis = true;
        drawNode.DebugDrawGame(ddraw, useColor, true, drawWithAxis);
    }

    public void DebugDrawVerlet(DebugDraw ddraw)
    {
        for (VerletNode vNode = verletNodes; vNode != null; vNode = (VerletNode)vNode.Next)
        {
            vNode.DebugDraw(ddraw);
        }
    }

    public void DebugDraw(DebugDraw ddraw, Vector3 useColor, bool drawShadow, bool drawSelected)
    {
        if (JointStart != null)
        {
            RecurseDebugDraw(JointStart, ddraw, useColor, drawShadow, drawSelected);
            // The ring around the root has radius scale.X plus the joint debug radius plus 2, in
            // the root's tint.
            ddraw.DrawCircle(JointStart.Pos, JointStart.Scale.X + Joint.debugRad + 2.0f, JointStart.Tint);
            // Verlet chains are left out of shadow drawing.
            if (!drawShadow)
                DebugDrawVerlet(ddraw);
        }
    }

    public void DebugDrawGame(DebugDraw ddraw, Vector3 useColor)
    {
        if (JointStart != null)
        {
            RecurseDebugDrawGame(JointStart, ddraw, useColor);
            DebugDrawVerlet(ddraw);
        }
    }


    /// <summary>
    /// Writes each joint's data followed by its hasStartChild and hasNext flags, in the same order
    /// as RecursiveLoadJoint. The Next branch comes before the StartChild branch, and the root's
    /// Next is skipped, so the record stream lines up on load.
    /// </summary>
    private void RecursiveSaveJoint(FileStream fs, float fileVersion, Joint copyFrom, ref Joint startJoint, Joint addTo, Joint oldJoint, bool parentStartChild)
    {
        copyFrom.Save(fs, fileVersion);
        Joint joint = copyFrom;
        bool addedStartJoint = false;
        if (startJoint == null)
        {
            addedStartJoint = true;
            startJoint = joint;
            addTo = joint;
        }
        else
        {
            if (parentStartChild && oldJoint != null)
                addTo = oldJoint;
        }

        bool hasStartChild = copyFrom.StartChild != null;
        bool hasNext = copyFrom.Next != null;

        // These two text lines tell the loader whether to expect a sibling record and a child
        // record after this joint.
        AnimNode.AddTextLine(fs, hasStartChild.ToString());
        AnimNode.AddTextLine(fs, hasNext.ToString());

        // child then next, where next can turn into a child... parent/child branching!
        // do next last so it doesn't recurse down branches instead of back along the tree
        // don't do the next if we added a startChild
        if (!addedStartJoint && hasNext)
        {
            oldJoint = joint;
            RecursiveSaveJoint(fs, fileVersion, (Joint)copyFrom.Next, ref startJoint, addTo, oldJoint, hasStartChild);
        }
        if (hasStartChild)
        {
            oldJoint = joint;
            RecursiveSaveJoint(fs, fileVersion, (Joint)copyFrom.StartChild, ref startJoint, addTo, oldJoint, hasStartChild);
        }
    }

    /// <summary>
    /// Rebuilds a joint tree from the stream written by RecursiveSaveJoint, attaching joints with
    /// the same parent rules as RecursiveCopyJoint. Siblings join the current parent, and a child's
    /// siblings join that child.
    /// </summary>
    private void RecursiveLoadJoint(ByteArray sr, float fileVersion, ref Joint startJoint, Joint addTo, Joint oldJoint, bool parentStartChild, TBox.ONCallback setONCallback, ContentManager contentMan)
    {
        int nodeIdNum = AnimNode.ReadInt(sr);
        Joint joint = new Joint(ParentScene, Vector2.Zero, String.Empty);

        // ONCallback is more efficient, no need to compare name on all new joints, then set it
        if (LowGame.allowTBoxes)
            joint.nodeBox.onCallback = setONCallback;

        joint.Load(sr, fileVersion, contentMan);
        bool addedStartJoint = false;
        if (startJoint == null)
        {
            addedStartJoint = true;
            startJoint = joint;
            addTo = joint;
        }
        else
        {
            if (parentStartChild && oldJoint != null)
                addTo = oldJoint;
            // Links the loaded joint under its parent before its own flags are read, so later
            // records attach to a tree that already has it.
            addTo.SetChildDirect(joint);    // just set it!
        }

        // The read order must match the two flags that RecursiveSaveJoint writes after each joint:
        // child first, then sibling.
        bool hasStartChild = AnimNode.ReadBool(sr);
        bool hasNext = AnimNode.ReadBool(sr);

        // child then next, where next can turn into a child... parent/child branching!
        // do next last so it doesn't recurse down branches instead of back along the tree
        // don't do the next if we added a startChild
        if (!addedStartJoint && hasNext)
        {
            oldJoint = joint;
            RecursiveLoadJoint(sr, fileVersion, ref startJoint, addTo, oldJoint, false, setONCallback, contentMan);
        }
        if (hasStartChild)
        {
            oldJoint = joint;
            RecursiveLoadJoint(sr, fileVersion, ref startJoint, addTo, oldJoint, true, setONCallback, contentMan);
        }
    }

    public void SaveVerlet(FileStream fs, float version)
    {
        // Writes the count first so that LoadVerlet knows how many node records follow.
        int vNodeCount = 0;
        AnimNode vNode = verletNodes;
        while (vNode != null)
        {
            vNodeCount++;
            vNode = vNode.Next;
        }
        AnimNode.AddTextLine(fs, vNodeCount.ToString());

        vNode = verletNodes;
        while (vNode != null)
        {
            vNode.Save(fs, version);
            vNode = vNode.Next;
        }
    }

    public void LoadVerlet(ByteArray sr, float version, ContentManager contentMan)
    {
        int vNodeCount = AnimNode.ReadInt(sr);
        // Appends one node per stored record; a count of zero leaves the list unchanged.
        for (int i = 0; i < vNodeCount; i++)
        {
            VerletNode vNode = AddVerletNode();      // really should just be 1
            vNode.Load(sr, version, ParentScene, contentMan);
        }
    }

    /// <summary>
    /// Writes a has-root flag, then the global joint id counter, then the joint tree. Verlet data
    /// is not written here.
    /// </summary>
    public override void Save(FileStream fs, float version)
    {
        bool hasJointStart = JointStart != null;
        AnimNode.AddTextLine(fs, hasJointStart.ToString());

        if (JointStart != null)
        {
            // Stores the static counter so that joints added after a load keep numbering from
            // where the saved skeleton stopped.
            AnimNode.AddTextLine(fs, Joint.nodeIdNum.ToString());
            Joint startJoint = null;
            Joint addTo = null;
            RecursiveSaveJoint(fs, version, JointStart, ref startJoint, addTo, null, false);
        }
    }

    public void Load(ByteArray sr, float version, TBox.ONCallback setONCallback, ContentManager contentMan)
    {
        // Logs the current managed heap size each time a skeleton loads.
        System.Console.WriteLine("Skeleton load. GCMem: " + System.GC.GetTotalMemory(false) + "\n");
        Joint jointStart = null;

        bool hasJointStart = AnimNode.ReadBool(sr);
        if (hasJointStart)
        {
            // Restores the static id counter, which all skeletons share.
            Joint.nodeIdNum = AnimNode.ReadInt(sr);
            Joint addTo = null;
            RecursiveLoadJoint(sr, version, ref jointStart, addTo, null, false, setONCallback, contentMan);
            // The loaded root's selection state is toggled once.
            jointStart.ToggleSelect();
        }

        // With no stored root, jointStart stays null and the skeleton ends up empty.
        JointStart = jointStart;

        // Poses the loaded tree once at frame 0 with zero time, using the loading scratch index
        // instead of a caller's index.
        UpdateTreeEditor(0f, 0f, LowGame.loadingThreadIndex);
    }

    /// <summary>
    /// Writes animation data for each joint in pre-order: the joint, then its child subtree, then
    /// its siblings. LoadAnim reads in the same order.
    /// </summary>
    public static void RecursiveSaveAnim(Joint joint, FileStream fs, float version)
    {
        if (joint != null)
        {
            joint.SaveAnim(fs, version);
            
            if (joint.StartChild != null)  // recurse downward
                RecursiveSaveAnim((Joint)joint.StartChild, fs, version);

            if (joint.Next != null)
                RecursiveSaveAnim((Joint)joint.Next, fs, version);
        }
    }

    public void SaveAnim(FileStream fs, float version)
    {
        RecursiveSaveAnim(JointStart, fs, version);
    }

    public static void RecursiveLoadAnim(Joint joint, ByteArray sr, float version, ContentManager contentMan)
    {
        if (joint != null)
        {
            // Stops reading once the data group is used up, so joints beyond the stored data keep
            // their existing channels.
            if (sr.arrayIndex < sr.arrayGroupEnd)     // extra data on joints can make it load channel lists on joints that aren't there.. mismatch
            {
                // Load animation channel
                joint.LoadAnim(sr, version, contentMan);

                if (joint.StartChild != null)  // recurse downward
                    RecursiveLoadAnim((Joint)joint.StartChild, sr, version, contentMan);

                if (joint.Next != null)
                    RecursiveLoadAnim((Joint)joint.Next, sr, version, contentMan);
            }
        }
    }

    /// <summary>
    /// Loads channels by tree position, matching the order of SaveAnim; a skeleton with a different
    /// shape gets data on the wrong joints.
    /// </summary>
    public void LoadAnim(ByteArray sr, float version, ContentManager contentMan)
    {
        RecursiveLoadAnim(JointStart, sr, version, contentMan);
    }

    // trust joint layers, ignore header id list.. just find based on id
    public void LoadAnimSearch(ByteArray sr, float version, ContentManager contentMan)
    {
        // Reads headers until the group ends, and routes each one by the joint id stored in it, so
        // joint order in the stream does not matter.
        if (JointStart != null)
        {
            while (sr.arrayIndex < sr.arrayGroupEnd)
            {
                int readJointId = -1;
                if(AnimChannelList.LoadHeader(sr, version, contentMan, ref readJointId))
                {
                    AnimNode findJoint = null;
                    // The id comes from the channel list header, not from tree position.
                    AnimNode.RecursiveFindNodeById(JointStart, readJointId, ref findJoint); // joint id stored in channel list
                    if (findJoint != null)
                    {
                        ((Joint)findJoint).ChannelList.LoadSearch(sr, version, contentMan);
                    }
                    else
                    {
                        // With no matching joint, the data is still read with a null target so
                        // that the stream moves past this entry.
                        AnimChannel.LoadSearch(null, sr, version, contentMan);  // find it's end
                    }
                }
            }
        }
    }
}
