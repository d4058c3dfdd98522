/*
 * Keeps a group's collision shapes as a tree of collision nodes hung from the group's start child,
 * where Next links siblings and StartChild links children. Nodes are added by appending to the
 * top-level Next chain, copied node by node from another group, or loaded from a stream. Copied
 * and loaded nodes are rebound to joints looked up by id in ParentScene, so the group must be
 * attached to its scene first. The static CollNode.nodeIdNum is shared by every group: it is reset
 * on construction, used in new node names, written by Save and restored by Load. Hit-flag, unbind
 * and debug-draw operations walk the whole tree recursively.
 */
using System.IO;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Content;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;

public class CollGroup : AnimNode
{
    /// <summary>
    /// Reads and writes the first collision node. The getter casts StartChild, so every top-level
    /// node must be a CollNode. The setter goes through Child only while no start child exists, and
    /// otherwise replaces startChild directly.
    /// </summary>
    public CollNode CollStart
    {
        get 
        {
            return (CollNode)StartChild; 
        }

        set
        {
            if (startChild == null)
            {
                Child = value;
            }
            else
            {
                startChild = value;
            }
        }
    }

    public CollGroup(string nodeName)
        :
        base(nodeName)
    {
        // The id counter is static, so creating any group resets numbering for all groups.
        CollNode.nodeIdNum = 0;
    }

    /// <summary>
    /// Copies copyFrom and everything reachable from it, keeping its shape. A node reached through
    /// Next is linked as Next of its source's copy. A node reached through StartChild becomes a
    /// child of that copy. startCollNode is passed by ref so the first copy made becomes the new
    /// root.
    /// </summary>
    private void RecursiveCopyBuild(CollNode copyFrom, ref CollNode startCollNode, CollNode addTo, CollNode oldCollNode, bool parentStartChild)
    {
        CollNode newCollNode = null;

        // Only ONE_JOINT and TWO_JOINT nodes are handled here.
        switch (copyFrom.nodeType)
        {
            case NodeType.ONE_JOINT:
                newCollNode = new CollOneJoint(Vector2.Zero, string.Empty);
                break;
            case NodeType.TWO_JOINT:
                newCollNode = new CollTwoJoint(Vector2.Zero, string.Empty);
                break;
        }
        newCollNode.GameCopy(copyFrom);

        AnimNode bindJointFind;

        // Two valid ids mean a two-joint binding; a single id means a one-joint binding. An id of
        // -1 means that side is unbound. If a lookup fails or finds something that is not a Joint,
        // the copy stays unbound.
        if (newCollNode.LoadedBindJointTwoId != -1 && newCollNode.LoadedBindJointId != -1)
        {
            // find the joint and rebind it.
            bindJointFind = null;
            ParentScene.FindJoint(newCollNode.LoadedBindJointId, ref bindJointFind);
            AnimNode bindJointTwoFind = null;
            ParentScene.FindJoint(newCollNode.LoadedBindJointTwoId, ref bindJointTwoFind);
            if (bindJointFind != null && bindJointFind is Joint && bindJointTwoFind != null && bindJointTwoFind is Joint)
            {
                newCollNode.Rebind((Joint)bindJointFind, (Joint)bindJointTwoFind, ParentScene);
            }
        }
        else if (newCollNode.LoadedBindJointId != -1)
        {
            // only bound to one joint.
            bindJointFind = null;
            RecursiveFindNodeById(ParentScene, newCollNode.LoadedBindJointId, ref bindJointFind);
            if (bindJointFind != null && bindJointFind is Joint)
            {
                newCollNode.Rebind((Joint)bindJointFind, ParentScene);
            }
        }

        // The first call arrives with startCollNode null, so it only records the root.
        if (startCollNode == null)
        {
            startCollNode = newCollNode;
            addTo = newCollNode;
        }
        else
        {
            // When reached through StartChild, the new node becomes a child of the node copied
            // just before it; when reached through Next, it follows that node.
            if (parentStartChild)
            {
                if (oldCollNode != null)
                {
                    addTo = oldCollNode;
                }
                addTo.SetChildDirect(newCollNode);
            }
            else
            {
                oldCollNode.SetNextDirect(newCollNode);
            }
        }

        // Next is copied before StartChild. Both calls pass this node's copy as oldCollNode, so
        // siblings and children attach to the matching copy.
        if (copyFrom.Next != null)
        {
            oldCollNode = newCollNode;
            RecursiveCopyBuild((CollNode)copyFrom.Next, ref startCollNode, addTo, oldCollNode, false);
        }

        if (copyFrom.StartChild != null)
        {
            oldCollNode = newCollNode;
            RecursiveCopyBuild((CollNode)copyFrom.StartChild, ref startCollNode, addTo, oldCollNode, true);
        }
    }

    public void Copy(CollGroup source)
    {
        // The copy runs only when the source has nodes. startChild is assigned directly and
        // replaces any existing chain without unbinding it.
        if (source.CollStart != null)
        {
            CollNode newCollNode = null;
            RecursiveCopyBuild(source.CollStart, ref newCollNode, null, null, true);
            startChild = newCollNode;
        }
    }

    public CollNode AddColl(Vector2 startPos)
    {
        // The name uses the current shared counter, for example "Coll3" when nodeIdNum is 3.
        CollNode newCollNode = new CollTwoJoint(startPos, "Coll" + CollNode.nodeIdNum);
        if (CollStart == null)
        {
            CollStart = newCollNode;
            return newCollNode;
        }
        else
        {
            AnimNode findNextEnd = null;
            // The new node is appended after the end that RecursiveFindNextEnd returns. If it
            // returns null, the new node is linked straight after CollStart.
            findNextEnd = RecursiveFindNextEnd(CollStart);

            if (findNextEnd != null)
            {
                findNextEnd.SetNextDirect(newCollNode);
            }
            else
            {
                CollStart.SetNextDirect(newCollNode);
            }
            return newCollNode;
        }
    }

    public override void DebugDraw(DebugDraw ddraw)
    {
        if (CollStart != null)
        {
            RecurseDebugDraw(CollStart, ddraw);
            // Marks the group root with a ring slightly wider than the node. For example, with
            // Scale.X of 5 and a debugRad of 4, the radius is 11.
            ddraw.DrawCircle(CollStart.Pos, CollStart.Scale.X + Joint.debugRad + 2, CollNode.collNodeColor);
        }
    }

    public override void DebugDrawLevEditor(DebugDraw ddraw)
    {
        if (CollStart != null)
        {
            RecurseDebugDrawLevEditor(CollStart, ddraw);
        }
    }

    public override void DebugDrawGame(DebugDraw ddraw)
    {
        if (CollStart != null)
        {
            RecurseDebugDrawGame(CollStart, ddraw);
        }
    }

    void DeleteUnbindCallback(AnimNode node)
    {
        // A null node skips the check. The node is unbound if either of its joints has been
        // deleted.
        CollNode collNode = (CollNode)node;
        if (collNode != null && ((collNode.BindJoint != null && collNode.BindJoint.Deleted) ||
            (collNode.BindJointTwo != null && collNode.BindJointTwo.Deleted)))
        {
            collNode.Unbind();
        }
    }

    /// <summary>
    /// Called after joints are deleted, so no collision node keeps pointing at a removed joint.
    /// </summary>
    public void DeleteUnbind()
    {
        if (CollStart != null)
        {
            RecursiveCall(CollStart, new RecurseCallback(DeleteUnbindCallback));
        }
    }

    /// <summary>
    /// Replaces the flags on cNode, its children and all its later siblings. Children are visited
    /// before siblings.
    /// </summary>
    public void RecursiveOverrideHitFlags(CollNode cNode, int newHitFlags)
    {
        cNode.HitFlags = newHitFlags;
        if (cNode.StartChild != null)
        {
            RecursiveOverrideHitFlags((CollNode)cNode.StartChild, newHitFlags);
        }
        if (cNode.Next != null)
        {
            RecursiveOverrideHitFlags((CollNode)cNode.Next, newHitFlags);
        }
    }

    public void OverrideHitFlags(int newHitFlags)
    {
        if (CollStart != null)
        {
            RecursiveOverrideHitFlags(CollStart, newHitFlags);
        }
    }

    public void RecursiveAddHitFlags(CollNode cNode, int addHitFlags)
    {
        // ORs the bits in. For example, 0b0010 with 0b0100 added gives 0b0110.
        cNode.HitFlags |= addHitFlags;
        if (cNode.StartChild != null)
        {
            RecursiveAddHitFlags((CollNode)cNode.StartChild, addHitFlags);
        }
        if (cNode.Next != null)
        {
            RecursiveAddHitFlags((CollNode)cNode.Next, addHitFlags);
        }
    }

    public void AddHitFlags(int addHitFlags)
    {
        if (CollStart != null)
        {
            RecursiveAddHitFlags(CollStart, addHitFlags);
        }
    }

    public void RecursiveRemoveHitFlags(CollNode cNode, int removeHitFlags)
    {
        // Clears only the given bits. For example, 0b0110 with 0b0100 removed gives 0b0010.
        cNode.HitFlags &= ~removeHitFlags;
        if (cNode.StartChild != null)
        {
            RecursiveRemoveHitFlags((CollNode)cNode.StartChild, removeHitFlags);
        }
        if (cNode.Next != null)
        {
            RecursiveRemoveHitFlags((CollNode)cNode.Next, removeHitFlags);
        }
    }

    public void RemoveHitFlags(int removeHitFlags)
    {
        if (CollStart != null)
        {
            RecursiveRemoveHitFlags(CollStart, removeHitFlags);
        }
    }

    CollNode LoadNode(ByteArray sr, float version, TBox.ONCallback setONCallback, ContentManager contentMan)
    {
        // The leading integer selects the node class: 1 gives a one-joint node and 2 gives a
        // two-joint node.
        int nodeType = ReadInt(sr);
        CollNode newCollNode = null;
        switch (nodeType)
        {
            case 1:
                newCollNode = new CollOneJoint(Vector2.Zero, string.Empty);
                break;
            case 2:
                newCollNode = new CollTwoJoint(Vector2.Zero, string.Empty);
                break;
        }

        // The callback is set before Load so that it is already present while the node reads its
        // data.
        if (LowGame.allowTBoxes)
        {
            newCollNode.nodeBox.onCallback = setONCallback;
        }
        newCollNode.Load(sr, version, contentMan);
        AnimNode bindJointFind;

        // Rebinding follows the same rules as in RecursiveCopyBuild and needs ParentScene to hold
        // the joints already.
        if (newCollNode.LoadedBindJointTwoId != -1 && newCollNode.LoadedBindJointId != -1)
        {
            // find the joint and rebind it.
            bindJointFind = null;
            ParentScene.FindJoint(newCollNode.LoadedBindJointId, ref bindJointFind);
            AnimNode bindJointTwoFind = null;
            ParentScene.FindJoint(newCollNode.LoadedBindJointTwoId, ref bindJointTwoFind);
            if (bindJointFind != null && bindJointFind is Joint && bindJointTwoFind != null && bindJointTwoFind is Joint)
            {
                newCollNode.Rebind((Joint)bindJointFind, (Joint)bindJointTwoFind, ParentScene);
            }
        }
        else if (newCollNode.LoadedBindJointId != -1)
        {
            // only bound to one joint.
            bindJointFind = null;
            RecursiveFindNodeById(ParentScene, newCollNode.LoadedBindJointId, ref bindJointFind);
            if (bindJointFind != null && bindJointFind is Joint)
            {
                newCollNode.Rebind((Joint)bindJointFind, ParentScene);
            }
        }

        return newCollNode;
    }

    public override void Save(FileStream fs, float version)
    {
        // Writes the id counter, then the length of the top-level Next chain, then each node in
        // that chain. Load reads them back in the same order.
        AddTextLine(fs, CollNode.nodeIdNum.ToString());

        AnimNode countNode = CollStart;
        int count = 0;
        while (countNode != null)
        {
            count++;
            countNode = countNode.Next;
        }
        AddTextLine(fs, count.ToString());

        if (CollStart != null)
        {
            AnimNode node = CollStart;
            while (node != null)
            {
                node.Save(fs, version);
                node = node.Next;
            }
        }
    }

    public void Load(ByteArray sr, float version, TBox.ONCallback setONCallback, ContentManager contentMan)
    {
        // Restores the shared counter, so names from later AddColl calls continue from the saved
        // value.
        CollNode.nodeIdNum = ReadInt(sr);
        int count = ReadInt(sr);
        // Clears the old chain first, so the next assignment takes the Child path in the CollStart
        // setter.
        CollStart = null;
        if (count > 0)
        {
            CollStart = LoadNode(sr, version, setONCallback, contentMan);
            // The first loaded node starts out selected.
            CollStart.Selected = true;
            CollNode node = CollStart;
            // Each further node is linked as Next of the one before, which rebuilds the top-level
            // order that Save wrote.
            for (int i = 1; i < count; i++)
            {
                CollNode newNode = LoadNode(sr, version, setONCallback, contentMan);
                node.SetNextDirect(newNode);
                node = newNode;
            }
        }
    }
}
