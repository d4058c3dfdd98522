/*
 * Holds a chain of text nodes linked through Next, with children hung below them, and keeps each
 * node bound to joints in ParentScene. Nodes are appended to the chain, deep-copied from another
 * group or loaded, and copy and load both look up saved joint ids to rebind them. Save writes the
 * static id counter, the top-level chain length and then each node, and Load reads them back in
 * that order.
 */
using System;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Input;
using Microsoft.Xna.Framework.Content;
using Microsoft.Xna.Framework.Audio;
using Microsoft.Xna.Framework.Graphics;
using EHelp;
using System.IO;

public class TextGroup : AnimNode
{
    /// <summary>
    /// The setter goes through the Child property only while the group is empty; otherwise it
    /// replaces the startChild field directly.
    /// </summary>
    public TextNode TextStart
    {
        get
        {
            return (TextNode)StartChild;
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

    public TextGroup(string nodeName)
        : base(nodeName)
    {
        // nodeIdNum is static and shared by every group, so constructing a group restarts the
        // numbering used for default names such as "Text0".
        TextNode.nodeIdNum = 0;
    }
    /// <summary>
    /// Rebuilds copyFrom and everything reachable through its Next and StartChild links, returning
    /// the first built node through startTextNode. oldTextNode is the node just built by the caller
    /// and becomes the parent when parentStartChild is set.
    /// </summary>
    void RecursiveCopyBuild(TextNode copyFrom, ref TextNode startTextNode, TextNode addTo, TextNode oldTextNode, bool parentStartChild)
    {
        TextNode newTextNode = null;

        switch (copyFrom.nodeType)
        {
            case NodeType.ONE_JOINT:
                newTextNode = new TextOneJoint(Vector2.Zero, String.Empty);
                break;
            default:
                break;
        }

        newTextNode.GameCopy(copyFrom);

        // Only a single bound joint is restored here, and only if the id resolves from ParentScene
        // to a Joint.
        if (newTextNode.LoadedBindJointId != -1)
        {
            //rebind
            AnimNode anim = null;
            RecursiveFindNodeById(ParentScene, newTextNode.LoadedBindJointId, ref anim);
            if (anim != null)
            {
                if (anim is Joint)
                {
                    newTextNode.Rebind((Joint)anim, ParentScene);
                }
            }
        }


        // The first node built becomes the start; its siblings join its Next chain, and children
        // are attached through addTo.
        if (startTextNode == null)
        {
            startTextNode = newTextNode;
        }
        else
        {
            //add to correct hierarchy level!  
            //if we are adding a child.. last node in hierarcy was parent.. so add to the last node in hierarchy

            if (parentStartChild)
            {
                if (oldTextNode != null)
                {
                    addTo = oldTextNode;//last node in hierarchy for child addition
                }
            }

            if (addTo == null)
            {
                RecursiveFindNextEnd(startTextNode).SetNextDirect(newTextNode);
            }
            else
            {
                addTo.SetChildDirect(newTextNode);
            }
        }

        if (copyFrom.Next != null)
        {
            oldTextNode = newTextNode;
            RecursiveCopyBuild((TextNode)copyFrom.Next, ref startTextNode, addTo, oldTextNode, false);
        }
        if (copyFrom.StartChild != null)
        {
            oldTextNode = newTextNode;
            RecursiveCopyBuild((TextNode)copyFrom.StartChild, ref startTextNode, addTo, oldTextNode, true);
        }
    }

    public void Copy(TextGroup source)
    {
        if (source.TextStart != null)
        {
            TextNode startTextNode = null;
            RecursiveCopyBuild(source.TextStart, ref startTextNode, null, null, true);
            startChild = startTextNode;
        }
    }

    public TextNode AddTextNode(Vector2 startPos)
    {
        TextNode newText = new TextOneJoint(startPos, "Text" + TextNode.nodeIdNum.ToString());

        if (TextStart == null)
        {
            TextStart = newText;
            return newText;
        }
        else
        {
            //add to end!
            AnimNode anim = null;
            // The new node goes after the last node of the top-level Next chain; if no end is
            // found it is linked straight after TextStart.
            anim = RecursiveFindNextEnd(TextStart);
            if (anim != null)
            {
                anim.SetNextDirect(newText);
            }
            else
            {
                TextStart.SetNextDirect(newText);
            }
            return newText;
        }
    }
    public override void Draw(GraphicsDeviceManager graphics, CamInfo camInfo)
    {
        if (TextStart != null && DrawOn)
        {
            // One PreDrawString/PostDrawString pair brackets the string drawing of all nodes, and
            // nothing is drawn when the group is empty or DrawOn is false.
            Quad.PreDrawString(graphics);
            RecurseDraw(TextStart, graphics, camInfo);
            Quad.PostDrawString(graphics);
        }
    }
    public override void DebugDraw(DebugDraw ddraw)
    {
        if (TextStart != null)
        {
            RecurseDebugDraw(TextStart, ddraw);

            // The extra circle around the start node, sized from its X scale plus the joint debug
            // radius plus 2, marks where the group begins.
            ddraw.DrawCircle(TextStart.Pos, TextStart.Scale.X + Joint.debugRad + 2.0f, TextNode.textNodeColor);
        }
    }
    public override void DebugDrawLevEditor(DebugDraw ddraw)
    {
        if (TextStart != null)
        {
            RecurseDebugDrawLevEditor(TextStart, ddraw);
        }
    }
    public override void DebugDrawGame(DebugDraw ddraw)
    {
        if (TextStart != null)
        {
            RecurseDebugDrawGame(TextStart, ddraw);
        }
    }

    private void DeleteUnbindCallback(AnimNode node)
    {
        TextNode tNode = (TextNode)node;

        if (tNode != null)
        {
            // A node is unbound if either of its bound joints has been flagged Deleted, even when
            // the other joint is still alive.
            if ((tNode.BindJoint != null && tNode.BindJoint.Deleted) || (tNode.BindJointTwo != null && tNode.BindJointTwo.Deleted))
            {
                tNode.Unbind();
            }
        }
    }
    public void DeleteUnbind()
    {
        //unbind all nodes bound to deleted joints
        if (TextStart != null)
        {
            RecursiveCall(TextStart, DeleteUnbindCallback);
        }
    }

    /// <summary>
    /// Reads one node record: an int type tag, then the node's own data, then rebinds it to the one
    /// or two joints whose ids it loaded.
    /// </summary>
    private TextNode LoadNode(ByteArray sr, float version, TBox.ONCallback setONCallback, ContentManager contentMan)
    {
        int savedType = ReadInt(sr);
        TextNode newNode = null;
        // Only ONE_JOINT is known; any other type leaves newNode null and the next access throws.
        switch (savedType)
        {
            case (int)NodeType.ONE_JOINT:
                newNode = new TextOneJoint(Vector2.Zero, String.Empty);
                break;
            default:
                break;
        }

        if (LowGame.allowTBoxes)
        {
            newNode.nodeBox.onCallback = setONCallback;
        }

        newNode.Load(sr, version, contentMan);


        // Two-joint binding is restored only when both ids were saved and both resolve to Joints
        // through ParentScene.FindJoint. A node with only its first id set takes the single-joint
        // path below.
        if (newNode.LoadedBindJointTwoId != -1 && newNode.LoadedBindJointId != -1)
        {
            //rebind
            AnimNode anim = null;
            ParentScene.FindJoint(newNode.LoadedBindJointId, ref anim);
            AnimNode animTwo = null;
            ParentScene.FindJoint(newNode.LoadedBindJointTwoId, ref animTwo);
            if (anim != null && animTwo != null)
            {

                if (anim is Joint && animTwo is Joint)
                {
                    newNode.Rebind((Joint)anim, (Joint)animTwo, ParentScene);
                }
            }
        }
        else if (newNode.LoadedBindJointId != -1)
        {
            //rebind
            AnimNode anim = null;
            RecursiveFindNodeById(ParentScene, newNode.LoadedBindJointId, ref anim);
            if (anim != null)
            {
                if (anim is Joint)
                {
                    newNode.Rebind((Joint)anim, ParentScene);
                }
            }
        }

        
        return newNode;
    }

    public override void Save(FileStream fs, float version)
    {
        // For a three-node chain with counter 5, Save writes "5", then "3", then each node's
        // record in chain order. Only nodes on the top-level Next chain are counted.
        AddTextLine(fs, TextNode.nodeIdNum.ToString());
        int nodeCount = 0;
        AnimNode currentAnim = TextStart;
        while (currentAnim != null)
        {
            nodeCount++;
            currentAnim = currentAnim.Next;
        }
        AddTextLine(fs, nodeCount.ToString());

        if (TextStart != null)
        {
            currentAnim = TextStart;
            while (currentAnim != null)
            {
                currentAnim.Save(fs, version);
                currentAnim = currentAnim.Next;
            }
        }
    }

    public void Load(ByteArray sr, float version, TBox.ONCallback setONCallback, ContentManager contentMan)
    {
        // Reads fields in the order Save wrote them; restoring the counter lets later default
        // names continue from the saved value.
        TextNode.nodeIdNum = ReadInt(sr);
        int nodeCount = ReadInt(sr);
        TextStart = null;
        if (nodeCount > 0)
        {
            TextStart = LoadNode(sr, version, setONCallback, contentMan);
            // The first loaded node is left selected, and each later node is linked after the
            // previous one so the chain keeps the saved order.
            TextStart.Selected = true;

            TextNode prevNode = TextStart;
            for (int i = 1; i < nodeCount; i++)
            {
                TextNode textNode = LoadNode(sr, version, setONCallback, contentMan);

                prevNode.SetNextDirect(textNode);
                prevNode = textNode;
            }
        }
    }
}
