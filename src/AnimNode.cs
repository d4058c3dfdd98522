/*
 * Builds a tree of editor nodes with first-child, next-sibling and previous-sibling links plus a
 * parent link. When LowGame.allowTBoxes is set, each node has an AnimNodeBox mirroring its place
 * in the tree and its selected and hidden state. Static walkers visit a node, then its child list,
 * then its following siblings, so a call on one node also covers the siblings after it. Selection
 * uses two flags: setting Selected also sets JustSelected, Update clears JustSelected, and
 * RecursiveClearOldSelected drops older selections. The rest are line-based text writers and
 * readers sharing a static buffer and the sticky readFailed flag.
 */
using System;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Content;
using Microsoft.Xna.Framework.Graphics;
using System.IO;
using System.Text;
using System.Diagnostics;
using System.Globalization;

/// <summary>
/// A TBox that keeps a link back to the AnimNode it stands for, so code working with boxes can
/// reach the node.
/// </summary>
public class AnimNodeBox : TBox
{
    /// <summary>
    /// Set once by the constructor; the node's own nodeBox field points back here, so node and box
    /// refer to each other.
    /// </summary>
    public AnimNode node = null;

    public AnimNodeBox(AnimNode newNode, string newText, Vector2 newPos, Vector3 newColor, BitmapFont newFont, BEffect newSquare) :
        base(newText, newPos, newColor, newFont, newSquare)
    {
        node = newNode;
        // Turned on for every node box, whatever text it is given.
        autoExpand = true;
    }
}


/// <summary>
/// Base node type; subclasses override the virtual position, bind, draw, save and load members,
/// most of which do nothing or return neutral values here.
/// </summary>
public class AnimNode
{
    public enum NodeType
    {
        SINGLE,
        ONE_JOINT,
        TWO_JOINT
    };

    /// <summary>
    /// Set to true by ReadLong, and by BuildInt on a ',' character; nothing here sets it back to
    /// false, so whoever checks it must clear it before a load.
    /// </summary>
    static public bool readFailed = false;
    /// <summary>
    /// Fixed culture for Convert.ToInt64 so that number parsing does not follow the machine's
    /// regional settings.
    /// </summary>
    static public CultureInfo englishCulture = new CultureInfo("en-US");

    /// <summary>
    /// Compared by RecurseDrawLimit and RecursiveFindNodeById; those walks treat equal ids as the
    /// same node.
    /// </summary>
    public int id;
    /// <summary>
    /// Null unless LowGame.allowTBoxes was set when the node was built, which is why every use of
    /// it is guarded by that flag.
    /// </summary>
    public AnimNodeBox nodeBox;
    bool selected = false;

    protected bool deleted = false;
    protected LowObj ownerObj = null;

    /// <summary>
    /// Children are a doubly linked list that starts at startChild; next and prev link siblings,
    /// and each child's parent points at the owner of the list.
    /// </summary>
    protected AnimNode startChild;
    protected AnimNode next;
    protected AnimNode prev;
    protected AnimNode parent;
    protected Joint bindJoint = null;
    /// <summary>
    /// A joint id held as a plain number, -1 until set; it is separate from the bindJoint reference
    /// and from BindJointId, which reads the id off the bound joint.
    /// </summary>
    protected int loadedBindJointId = -1;

    public bool Deleted
    {
        get { return deleted; }
        set { deleted = value; }
    }

    public LowObj OwnerObj
    {
        get { return ownerObj; }
        set { ownerObj = value; }
    }

    /// <summary>
    /// Scales an offset for a depth value: X is multiplied by (depth + 1) and Y by (1 + depthY *
    /// depth). For offset (2, 4), depth 1 and depthY 0.5, the result is (4, 6).
    /// </summary>
    static public Vector2 DepthMod(Vector2 ofsPos, float checkDepth, float checkDepthY)
    {
        ofsPos.X = ofsPos.X * (checkDepth + 1.0f);
        ofsPos.Y = ofsPos.Y + ofsPos.Y * (checkDepthY * checkDepth);
        return ofsPos;
    }
    /// <summary>
    /// Undoes DepthMod by dividing by the same factors: (4, 6) with depth 1 and depthY 0.5 goes
    /// back to (2, 4). A depth of -1, or depthY * depth equal to -1, makes a divisor zero.
    /// </summary>
    static public Vector2 DepthModInverse(Vector2 ofsPos, float checkDepth, float checkDepthY)
    {
        ofsPos.X = ofsPos.X * (1.0f / (checkDepth + 1.0f));
        ofsPos.Y = ofsPos.Y * (1.0f / (checkDepthY * checkDepth + 1.0f));
        return ofsPos;
    }

    public virtual int LoadedBindJointId
    {
        get { return loadedBindJointId; }
        set { loadedBindJointId = value; }
    }
    /// <summary>
    /// The base node has no second joint, so it reports -1 and ignores writes; nodes bound to two
    /// joints override it.
    /// </summary>
    public virtual int LoadedBindJointTwoId
    {
        get { return -1; }
        set { }
    }

    protected Vector2 pos = Vector2.Zero;

    public virtual Vector2 Pos
    {
        get { return pos; }
        set { pos = value; }
    }
    public virtual Vector2 DrawPos
    {
        get { return pos; }
        set { pos = value; }
    }

    protected Vector2 scale = new Vector2(1.0f, 1.0f);
    public virtual Vector2 Scale
    {
        get { return scale; }
        set { scale = value; }
    }

    /// <summary>
    /// Scale is used directly as the half extents, so a scale of (1, 1) means a box two units wide
    /// and two units tall.
    /// </summary>
    public virtual Vector2 HalfSize
    {
        get { return new Vector2(Scale.X, Scale.Y); }
    }
    public virtual float HalfSizeX
    {
        get { return Scale.X; }
    }
    public virtual float HalfSizeY
    {
        get { return Scale.Y; }
    }

    private bool parentSelected = false;
    private bool justSelected = false;
    private bool possibleSelection = false;

    protected float angle = 0.0f;
    public virtual float Angle
    {
        get { return angle; }
        set { angle = value; }
    }


    static public Vector3 colorSelected = new Vector3(1, 0.7f, 0.7f);
    static public Vector3 colorParentSelected = new Vector3(1, 0.2f, 0.2f);
    static public Vector3 colorPossibleSelection = new Vector3(1, 1, 0.7f);
    static public Vector3 colorWireframe = new Vector3(0.4f, 0.4f, 0.4f);
    static public Vector3 colorUnbound = new Vector3(0.4f, 0.4f, 0.7f);

    static public Vector3 bindNodeColor = new Vector3(0.7f, 0.7f, 0.4f);

    /// <summary>
    /// The base node has no tint or alpha; reads give zero and writes are dropped unless a subclass
    /// overrides them.
    /// </summary>
    public virtual Vector3 Tint
    {
        get { return Vector3.Zero; }
        set { }
    }
    public virtual float Alpha
    {
        get { return 0.0f; }
        set { }
    }

    static public float selectedRad = 2.0f;

    protected bool drawOn = true;
    public virtual bool DrawOn
    {
        get { return drawOn; }
        // The box's hidden flag is kept opposite to drawOn, so the tree view shows only nodes that
        // are drawn.
        set
        {
            drawOn = value;
            if (LowGame.allowTBoxes)
            {
                nodeBox.ObjHidden = !drawOn;
            }
        }
    }
    /// <summary>
    /// Sets DrawOn on the node, on everything below it and on all siblings after it, with their
    /// subtrees; to change only one subtree, call it on that subtree's first child after setting
    /// the root itself.
    /// </summary>
    static public void RecursiveDrawOnToggle(AnimNode node, bool drawValue)
    {
        node.DrawOn = drawValue;

        if (node.StartChild != null)
        {
            RecursiveDrawOnToggle(node.StartChild, drawValue);
        }
        if (node.Next != null)
        {
            RecursiveDrawOnToggle(node.Next, drawValue);
        }
    }


    static public bool currentLoadVersionOld = false;

    /// <summary>
    /// One buffer shared by every ByteArray reader; ReadBytes returns this same array, so its
    /// contents are good only until the next ByteArray read.
    /// </summary>
    static public int readCharsMax = 256;
    static public char[] readChars = new char[readCharsMax];
    /// <summary>
    /// Holds the characters after 'E' that FindExponent passes to BuildInt.
    /// </summary>
    static private char[] floatChar = new char[3];

    /// <summary>
    /// A carriage return, compared against both bytes and chars when stripping or skipping line
    /// endings.
    /// </summary>
    static private char slashR = '\r';


    static public string falseString = "False";
    static public string falseStringShort = "F";
    static public string trueStringShort = "T";

    static public char falseChar = 'F';
    static public char falseLowerChar = 'f';
    static public char trueChar = 'T';


    public bool ParentSelected
    {
        get { return parentSelected; }
        set { parentSelected = value; }
    }

    public bool JustSelected
    {
        get { return justSelected; }
        set { justSelected = value; }
    }

    public bool PossibleSelection
    {
        get { return possibleSelection; }
        set { possibleSelection = value; }
    }

    /// <summary>
    /// Setting this also sets JustSelected to the same value, so a node selected in this frame is
    /// protected from RecursiveClearOldSelected until the next Update clears that flag.
    /// </summary>
    public bool Selected
    {
        get { return selected; }
        set
        {
            selected = value;
            justSelected = selected;
        }
    }

    /// <summary>
    /// The box is made only when boxes are allowed, using the first loaded font; the node name is
    /// only passed on as the box's text.
    /// </summary>
    public AnimNode(string nodeName)
    {
        if (LowGame.allowTBoxes)
        {
            nodeBox = new AnimNodeBox(this, nodeName, Vector2.Zero, TBox.buttonColor, LowGame.fonts[0], LowGame.colorSquare);
        }
    }

    public AnimNode StartChild
    {
        get { return startChild; }
    }
    public AnimNode Next
    {
        get { return next; }
    }
    public AnimNode Prev
    {
        get { return prev; }
    }

    /// <summary>
    /// Walks the sibling list one recursion level per node until it reaches the last one, then
    /// appends the value and links its prev and, with boxes on, its box. The ref parameters are
    /// never reassigned. The new node's parent is not set here; the Child setter sets it first.
    /// </summary>
    static void RecurseSetSibling(ref AnimNode node, ref AnimNode value)
    {
        if (node.next == null)
        {
            node.next = value;
            value.prev = node;
            if (LowGame.allowTBoxes)
            {
                node.nodeBox.Next = node.next.nodeBox;
            }
        }
        else
        {
            RecurseSetSibling(ref node.next, ref value);
        }
    }

    /// <summary>
    /// Write-only: assigning a node appends it at the end of this node's child list, and assigning
    /// null is ignored. Parent is set through the virtual property, so subclass overrides of it
    /// run.
    /// </summary>
    public AnimNode Child
    {
        set
        {
            if (value != null)
            {
                value.Parent = this;
                if (startChild == null)
                {
                    startChild = value;
                    if (LowGame.allowTBoxes)
                    {
                        nodeBox.Child = startChild.nodeBox;
                    }
                }
                else
                {
                    AnimNode sChild = startChild;
                    RecurseSetSibling(ref sChild, ref value);
                }
            }
        }
    }

    /// <summary>
    /// On failure, saves the message and the caller's stack frame to the error file. In fullscreen
    /// the message is printed and the window leaves fullscreen instead of throwing; otherwise an
    /// exception is thrown.
    /// </summary>
    public void ASSERT(bool condition, string message)
    {
        if (!condition)
        {
            StackTrace stackTrace = new StackTrace(true);
            bool fullscreen = false;

            if (Editor != null)
            {
                fullscreen = Editor.graphics.IsFullScreen;
            }

            // Frame 1 is the method that called ASSERT, not ASSERT itself.
            string errorMessage = message + "\nStack: " + stackTrace.GetFrame(1).ToString();
            LowGame.SaveToErrorFile(errorMessage);
            if (fullscreen)
            {
                System.Console.WriteLine(errorMessage);
                Editor.graphics.ToggleFullScreen();
            }
            else
            {
                throw new Exception(errorMessage);
            }
        }
    }

    /// <summary>
    /// Places newChild directly before this node in the parent's child list. The parent must not be
    /// null, since it is dereferenced right away. The boxes are relinked first, before the node
    /// links change.
    /// </summary>
    public void Insert(AnimNode newChild)
    {
        if (LowGame.allowTBoxes)
        {
            nodeBox.Insert(newChild.nodeBox);
        }
        // When this node heads the list, newChild becomes the parent's new startChild, so walks
        // from the parent reach it first.
        if (parent.startChild == this)
        {
            parent.startChild = newChild;
            prev = newChild;
            newChild.next = this;
            newChild.parent = parent;
        }
        else
        {
            if (prev != null)
            {
                prev.next = newChild;
            }
            newChild.prev = prev;
            newChild.next = this;
            prev = newChild;
            newChild.parent = parent;
        }
    }

    public virtual AnimNode Parent
    {
        get { return parent; }
        set { parent = value; }        
    }

    /// <summary>
    /// Only the direct parent is checked; a node deeper in the tree gets null here even if an
    /// ancestor is a Scene.
    /// </summary>
    public Scene ParentScene
    {
        get 
        {
            if (parent is Scene)
                return (Scene)parent;
            else
                return null;
        }
    }

    /// <summary>
    /// Falls back to LowGame.staticGame whenever the direct parent is not a Scene.
    /// </summary>
    public LowGame Editor
    {
        get 
        {
            if (parent is Scene)
            {
                Scene parentScene = (Scene)parent;
                return parentScene.editor;
            }
            else
                return LowGame.staticGame;
        }
    }

    public virtual Joint BindJoint
    {
        get { return bindJoint; }
        set { bindJoint = value; }
    }
    public virtual Joint BindJointTwo
    {
        get { return null;  }
        set { }
    }
    public virtual Joint BindJointThree
    {
        get { return null; }
        set { }
    }
    public virtual Joint BindJointFour
    {
        get { return null; }
        set { }
    }
    /// <summary>
    /// Reads the id from the bound joint and gives -1 when the node is unbound.
    /// </summary>
    public virtual int BindJointId
    {
        get 
        {
            if (bindJoint != null)
            {
                return bindJoint.id;
            }
            else
                return -1;
        }
    }
    /// <summary>
    /// The base node has only one joint, so the second, third and fourth ids are always -1 unless a
    /// subclass overrides them.
    /// </summary>
    public virtual int BindJointTwoId
    {
        get { return -1; }
    }
    public virtual int BindJointThreeId
    {
        get { return -1; }
    }
    public virtual int BindJointFourId
    {
        get { return -1; }
    }


    /// <summary>
    /// Follows next links to the last sibling, using one recursion level per sibling, and returns
    /// the node itself when it has no next.
    /// </summary>
    static public AnimNode RecursiveFindNextEnd(AnimNode node)
    {
        if (node.next == null)
        {
            return node;
        }
        else
        {
            return RecursiveFindNextEnd(node.next);
        }
    }

    /// <summary>
    /// Appends a child like the Child setter, but writes the parent field directly, skipping any
    /// Parent override, and links boxes with SetLastNext.
    /// </summary>
    public void SetChildDirect(AnimNode newChild)
    {
        newChild.parent = this;

        if (startChild == null)
        {
            startChild = newChild;
            if (LowGame.allowTBoxes)
            {
                nodeBox.Child = newChild.nodeBox;
            }
        }
        else
        {
            AnimNode lastChild = RecursiveFindNextEnd(startChild);

            lastChild.next = newChild;
            newChild.prev = lastChild;
            if (LowGame.allowTBoxes)
            {
                lastChild.nodeBox.SetLastNext(newChild.nodeBox);
            }
        }
    }

    /// <summary>
    /// Overwrites next without looking at the old one, so a node that was after this one is no
    /// longer reachable from it; the links on newNext's far side are left as they were.
    /// </summary>
    public void SetNextDirect(AnimNode newNext)
    {
        newNext.parent = parent;
        newNext.prev = this;
        next = newNext;
        if (LowGame.allowTBoxes)
        {
            nodeBox.Next = newNext.nodeBox;
        }
    }

    /// <summary>
    /// Goes through the Selected property, so JustSelected follows the new value, and copies the
    /// result to the box's ON state.
    /// </summary>
    public void ToggleSelect()
    {
        Selected = !Selected;
        if (LowGame.allowTBoxes)
        {
            nodeBox.ON = Selected;
        }
    }

    /// <summary>
    /// Pre-order search, stopping at the first selected node: the node itself, then its children,
    /// then its following siblings. retNode must be null on entry, because a non-null value stops
    /// the sibling search.
    /// </summary>
    static public void RecursiveFindSelected(AnimNode node, ref AnimNode retNode)
    {
        if (node != null)
        {
            if (node.Selected)
            {
                retNode = node;
            }
            else
            {
                if (node.startChild != null)
                {
                    RecursiveFindSelected(node.startChild, ref retNode);
                }
                // Skips the siblings once the child search has found a node, so the first match in
                // pre-order is kept.
                if (retNode == null && node.next != null)
                {
                    RecursiveFindSelected(node.next, ref retNode);
                }
            }
        }
    }

    /// <summary>
    /// Same search as RecursiveFindSelected, but a node also matches when its box is ON, even if
    /// its Selected flag is false.
    /// </summary>
    static public void RecursiveFindSelectedOrON(AnimNode node, ref AnimNode retNode)
    {
        if (node != null)
        {
            if (node.Selected || (LowGame.allowTBoxes && node.nodeBox.ON))
            {
                retNode = node;
            }
            else
            {
                if (node.startChild != null)
                {
                    RecursiveFindSelectedOrON(node.startChild, ref retNode);
                }
                if (retNode == null && node.next != null)
                {
                    RecursiveFindSelectedOrON(node.next, ref retNode);
                }
            }
        }
    }

    /// <summary>
    /// Deselects every node in the walk that is selected but not JustSelected, so only nodes
    /// selected since the last Update stay selected.
    /// </summary>
    static public void RecursiveClearOldSelected(AnimNode node)
    {
        if (node != null)
        {
            if (node.Selected && !node.JustSelected)
            {
                node.Selected = false;
                if (LowGame.allowTBoxes)
                {
                    node.nodeBox.ON = false;
                }
            }
            if (node.startChild != null)
            {
                RecursiveClearOldSelected(node.startChild);
            }
            if (node.next != null)
            {
                RecursiveClearOldSelected(node.next);
            }
        }
    }

    /// <summary>
    /// True when node is parentNode or its direct child. Otherwise it climbs while the parent is a
    /// Joint, Quad or CollNode; the first parent of another type ends the climb with false.
    /// </summary>
    static public bool RecursiveNodeIsChild(AnimNode parentNode, AnimNode node)
    {
        if (node.parent == parentNode)
            return true;
        else if (node == parentNode)
            return true;
        else if (node != null && 
            (node.Parent is Joint || node.Parent is Quad || node.Parent is CollNode))
            return RecursiveNodeIsChild(parentNode, node.Parent);
        else
            return false;
    }


    public delegate void RecurseCallback(AnimNode node);
    /// <summary>
    /// Callbacks for RecursiveCall that mark or unmark a node and everything the walk reaches.
    /// </summary>
    private void RecursiveCallbackSetDeleted(AnimNode node)
    {
        node.Deleted = true;
    }
    private void RecursiveSetDeleted(AnimNode node)
    {
        RecursiveCall(node, new RecurseCallback(RecursiveCallbackSetDeleted));
    }

    /// <summary>
    /// Marks this node and its whole subtree deleted and unlinks this node from its siblings. The
    /// children stay attached through startChild, so the subtree stays whole for Undelete.
    /// </summary>
    public virtual void Delete()
    {
        if (LowGame.allowTBoxes)
        {
            nodeBox.Delete();
        }
        RecursiveCallbackSetDeleted(this);

        if (StartChild != null)
        {
            // Starting at StartChild covers all of this node's children and their subtrees, but
            // not this node's own siblings.
            RecursiveSetDeleted(StartChild);
        }

        // If this node heads the list, the parent's startChild moves to next; otherwise the
        // previous sibling skips over this node.
        if (parent != null && parent.startChild == this)
        {
            parent.startChild = next;
        }
        else if(prev != null)
        {
            prev.next = next;
        }
        if (next != null)
        {
            next.prev = prev;
        }

        // Clearing these links stops later walks from this node reaching its former siblings or
        // parent.
        prev = null;
        next = null;
        parent = null;
    }

    private void RecursiveCallbackUndelete(AnimNode node)
    {
        node.Deleted = false;
    }
    private void RecursiveUndelete(AnimNode node)
    {
        RecursiveCall(node, new RecurseCallback(RecursiveCallbackUndelete));
    }
    /// <summary>
    /// Only clears the deleted flags on this node and its subtree; the node is not relinked, so the
    /// caller must put it back into a tree itself.
    /// </summary>
    public virtual void Undelete()
    {
        RecursiveCallbackUndelete(this);

        if (StartChild != null)
        {
            RecursiveUndelete(StartChild);
        }
    }

    /// <summary>
    /// The base copy takes only the raw position field, not scale, angle or links; subclasses
    /// extend it.
    /// </summary>
    public virtual void Copy(AnimNode node)
    {
        pos = node.pos;
    }

    public virtual void SetToWorldSpace()
    {
    }

    public virtual void Draw(GraphicsDeviceManager graphics, CamInfo camInfo)
    {
    }
    public virtual void DebugDraw(DebugDraw ddraw)
    {
    }
    public virtual void DebugDrawLevEditor(DebugDraw ddraw)
    {
    }
    public virtual void DebugDrawGame(DebugDraw ddraw)
    {
    }
    public virtual void DebugDrawSelected(DebugDraw ddraw)
    {
    }
    public virtual bool MouseTouching(GameMouse gameMouse, CamInfo camInfo)
    {
        return false;
    }
    /// <summary>
    /// Post-order: children and following siblings are handled before the node itself. Any node
    /// with checkJoint in one of its four bind slots has Unbind called on it.
    /// </summary>
    static public void RecursiveUnbind(AnimNode node, Joint checkJoint)
    {
        if (node.StartChild != null)
        {
            RecursiveUnbind(node.StartChild, checkJoint);
        }
        if (node.Next != null)
        {
            RecursiveUnbind(node.Next, checkJoint);
        }

        if (node.BindJoint == checkJoint ||
            node.BindJointTwo == checkJoint ||
            node.BindJointThree == checkJoint ||
            node.BindJointFour == checkJoint)
        {
            node.Unbind();
        }
    }

    public virtual void Bind(Joint newJoint)
    {
    }
    public virtual void Rebind(Joint newJoint, Scene parentScene)
    {
    }
    public virtual void DuplicateBind(AnimNode source, Joint newJoint)
    {
    }
    public virtual void Bind(Joint newJoint, Joint newJointTwo)
    {
    }
    public virtual void Rebind(Joint newJoint, Joint newJointTwo, Scene parentScene)
    {
    }
    public virtual void DuplicateBind(AnimNode source, Joint newJoint, Joint newJointTwo)
    {
    }
    public virtual void DuplicateBindWithinTree(AnimNode source, Joint newJoint, Joint newJointTwo)
    {
    }
    public virtual void Unbind()
    {
    }

    public virtual TBox MakeInfoBox()
    {
        return null;
    }

    /// <summary>
    /// Turns on the expander of each ancestor's box, going upward, and stops at the first ancestor
    /// without a box or expander; with boxes off nothing changes.
    /// </summary>
    static public void ExpandParents(AnimNode sObj)
    {
        for (AnimNode node = sObj; 
            node.Parent != null && node.Parent.nodeBox != null && node.Parent.nodeBox.Expander != null; 
            node = node.Parent)
        {
            node.Parent.nodeBox.Expander.ON = true;
        }
    }

    /// <summary>
    /// True only when the great-grandparent is a Scene, meaning the node sits exactly three levels
    /// below a Scene.
    /// </summary>
    public virtual bool ParentIsStartNode()
    {
        if (parent != null && parent.parent != null && parent.parent.parent != null &&
            parent.parent.parent is Scene)
        {
            return true;
        }
        else
            return false;
    }

    /// <summary>
    /// Pre-order: the callback runs on the node, then on its subtree, then on each following
    /// sibling and its subtree.
    /// </summary>
    static public void RecursiveCall(AnimNode node, RecurseCallback callback)
    {
        if (node != null)
        {
            callback.Invoke(node);
            if (node.StartChild != null)
            {
                RecursiveCall(node.StartChild, callback);
            }
            if (node.Next != null)
            {
                RecursiveCall(node.Next, callback);
            }
        }
    }

    //This callback can reset the current recursion depth
    public delegate bool RecurseCallbackResetable(AnimNode node);
    /// <summary>
    /// When the callback returns true, the walk goes on from resetNode's children and resetNode's
    /// following siblings, and the current node's own children and siblings are skipped. The
    /// callback must stop returning true at some point, or the walk never ends.
    /// </summary>
    static private void RecursiveCallResetableInternal(AnimNode resetNode, AnimNode node, RecurseCallbackResetable callback)
    {
        if (node != null)
        {
            if (callback.Invoke(node))
            {
                // Only the local variable changes; resetNode itself is not passed to the callback
                // again here, only its children and siblings are walked.
                node = resetNode;
            }
            if (node.StartChild != null)
            {
                RecursiveCallResetableInternal(resetNode, node.StartChild, callback);
            }
            if (node.Next != null)
            {
                RecursiveCallResetableInternal(resetNode, node.Next, callback);
            }
        }
    }

    /// <summary>
    /// The starting node is also the reset point, so a true result restarts the walk just below
    /// that node.
    /// </summary>
    static public void RecursiveCallResetable(AnimNode node, RecurseCallbackResetable callback)
    {
        RecursiveCallResetableInternal(node, node, callback);
    }

    /// <summary>
    /// Draws two lines from the node to the joint's draw position. They start on either side of the
    /// node, at a distance equal to the smaller half size, forming a narrow wedge that points at
    /// the joint.
    /// </summary>
    public virtual void DebugDrawConnect(DebugDraw ddraw, Joint connectNode, Vector3 drawColor)
    {
        float dotSize = HalfSizeX;
        if (dotSize > HalfSizeY)
            dotSize = HalfSizeY;

        Vector2 offset = new Vector2(dotSize, 0.0f);
        Vector2 dirVec = connectNode.drawInfo.pos - DrawPos;
        // The angle to the joint plus a quarter turn; rotating (dotSize, 0) by it, and then by a
        // further half turn, gives the two side points.
        float angle = (float)(Math.Atan2(dirVec.Y, dirVec.X) + (Math.PI / 2.0));
        offset = MathHelp.RotateVector(offset, angle);
        ddraw.DrawLine(offset + DrawPos, connectNode.drawInfo.pos, drawColor);
        Vector2 offsetR = MathHelp.RotateVector(offset, (float)(Math.PI));
        ddraw.DrawLine(offsetR + DrawPos, connectNode.drawInfo.pos, drawColor);
    }

    /// <summary>
    /// Draws the node's local axes from its draw position: X along Angle with length HalfSizeX in
    /// red, and Y a quarter turn further with length HalfSizeY in green.
    /// </summary>
    public virtual void DebugDrawAxes(DebugDraw ddraw)
    {
        Vector2 colLoc = HalfSizeX * MathHelp.AngToVector(Angle) + DrawPos;
        ddraw.DrawLine(DrawPos, colLoc, Vector3.UnitX);
        colLoc = HalfSizeY * MathHelp.AngToVector((float)Math.PI / 2.0f + Angle) + DrawPos;
        ddraw.DrawLine(DrawPos, colLoc, Vector3.UnitY);
    }

    /// <summary>
    /// Like the other Recurse draw walks, this runs pre-order over the node, its subtree and its
    /// following siblings.
    /// </summary>
    static public void RecurseDebugDrawGame(AnimNode drawNode, DebugDraw ddraw)
    {
        drawNode.DebugDrawGame(ddraw);
        if (drawNode.StartChild != null)
        {
            RecurseDebugDrawGame(drawNode.StartChild, ddraw);
        }
        if (drawNode.Next != null)
        {
            RecurseDebugDrawGame(drawNode.Next, ddraw);
        }
    }

    static public void RecurseDebugDrawLevEditor(AnimNode drawNode, DebugDraw ddraw)
    {
        drawNode.DebugDrawLevEditor(ddraw);
        if (drawNode.StartChild != null)
        {
            RecurseDebugDrawLevEditor(drawNode.StartChild, ddraw);
        }
        if (drawNode.Next != null)
        {
            RecurseDebugDrawLevEditor(drawNode.Next, ddraw);
        }
    }

    static public void RecurseDebugDraw(AnimNode drawNode, DebugDraw ddraw)
    {
        drawNode.DebugDraw(ddraw);
        if (drawNode.StartChild != null)
        {
            RecurseDebugDraw(drawNode.StartChild, ddraw);
        }
        if (drawNode.Next != null)
        {
            RecurseDebugDraw(drawNode.Next, ddraw);
        }
    }

    /// <summary>
    /// Draws in pre-order, but reaching a node whose id equals stopQuad's id stops that branch:
    /// that node, its subtree and the siblings after it are skipped. Siblings of its ancestors are
    /// still drawn when the walk unwinds.
    /// </summary>
    static public void RecurseDrawLimit(AnimNode quad, AnimNode stopQuad, GraphicsDeviceManager graphics, CamInfo camInfo)
    {
        // Nodes are matched by id, not by reference, so a different node with the same id also
        // stops drawing.
        if (quad.id == stopQuad.id)
            return;
        quad.Draw(graphics, camInfo);
        if (quad.StartChild != null)
        {
            RecurseDrawLimit(quad.StartChild, stopQuad, graphics, camInfo);
        }
        if (quad.Next != null)
        {
            RecurseDrawLimit(quad.Next, stopQuad, graphics, camInfo);
        }
    }

    static public void RecurseDraw(AnimNode quad, GraphicsDeviceManager graphics, CamInfo camInfo)
    {
        quad.Draw(graphics, camInfo);
        if (quad.StartChild != null)
        {
            RecurseDraw(quad.StartChild, graphics, camInfo);
        }
        if (quad.Next != null)
        {
            RecurseDraw(quad.Next, graphics, camInfo);
        }
    }

    /// <summary>
    /// Finds the first node in pre-order whose primary BindJoint has the given id; the second to
    /// fourth joints are not checked. destQuad must be null on entry.
    /// </summary>
    static public void RecurseFindQuadByJointId(AnimNode recurseQuad, int jointId, ref AnimNode destQuad)
    {
        if (recurseQuad.BindJoint != null && recurseQuad.BindJoint.id == jointId)
        {
            destQuad = recurseQuad;
        }
        else
        {
            if (recurseQuad.StartChild != null)
            {
                RecurseFindQuadByJointId(recurseQuad.StartChild, jointId, ref destQuad);
                if(destQuad != null)
                    return;
            }
            if (recurseQuad.Next != null)
            {
                RecurseFindQuadByJointId(recurseQuad.Next, jointId, ref destQuad);
                if(destQuad != null)
                    return;
            }
        }
    }


    /// <summary>
    /// Runs Update in pre-order; the base Update clears JustSelected, so this walk ends the
    /// protection that RecursiveClearOldSelected relies on.
    /// </summary>
    static public void RecursiveUpdate(AnimNode drawNode, GameMouse gameMouse, GraphicsDeviceManager graphics, FrameTime frameTime)
    {
        drawNode.Update(gameMouse, graphics, frameTime);
        if (drawNode.StartChild != null)
        {
            RecursiveUpdate(drawNode.StartChild, gameMouse, graphics, frameTime);
        }
        if (drawNode.Next != null)
        {
            RecursiveUpdate(drawNode.Next, gameMouse, graphics, frameTime);
        }
    }

    /// <summary>
    /// Searches children, then following siblings, then the node itself, and keeps the first match.
    /// If ids repeat, a match in a subtree or in a later sibling wins over the node itself. retNode
    /// must start as null.
    /// </summary>
    static public void RecursiveFindNodeById(AnimNode startNode, int findId, ref AnimNode retNode)
    {
        if (startNode.StartChild != null && retNode == null)
        {
            RecursiveFindNodeById(startNode.StartChild, findId, ref retNode);
        }
        if (startNode.Next != null && retNode == null)
        {
            RecursiveFindNodeById(startNode.Next, findId, ref retNode);
        }
        if (retNode == null && startNode.id == findId)
        {
            retNode = startNode;
        }
    }

    /// <summary>
    /// Ignores ids and compares squared distances from each DrawPos to testPos across the subtree
    /// and following siblings. closeDistSqrd must start above any real distance, such as
    /// float.MaxValue. Because the test is strict, the node visited first keeps a tie.
    /// </summary>
    static public void RecursiveFindClosestById(AnimNode startNode, Vector2 testPos, ref float closeDistSqrd, ref AnimNode retNode)
    {
        if (startNode.StartChild != null)
        {
            RecursiveFindClosestById(startNode.StartChild, testPos, ref closeDistSqrd, ref retNode);
        }
        if (startNode.Next != null)
        {
            RecursiveFindClosestById(startNode.Next, testPos, ref closeDistSqrd, ref retNode);
        }

        float newDistSqrd = Vector2.DistanceSquared(startNode.DrawPos, testPos);
        if (newDistSqrd < closeDistSqrd)
        {
            closeDistSqrd = newDistSqrd;
            retNode = startNode;
        }
    }

    /// <summary>
    /// Resets JustSelected each frame, so selections made before this point count as old for the
    /// next RecursiveClearOldSelected.
    /// </summary>
    public virtual void Update(GameMouse gameMouse, GraphicsDeviceManager graphics, FrameTime frameTime)
    {
        JustSelected = false;
    }

    public virtual void Save(FileStream fs, float version)
    {
    }

    public virtual void Load(ByteArray sr, float version, ContentManager contentMan)
    {
    }

    /// <summary>
    /// Removes at most one carriage-return byte: if any is present, the copy is one byte shorter
    /// and only the first '\r' is skipped, while any later ones are copied. For the bytes of
    /// "a\r\nb", the result is "a\nb".
    /// </summary>
    static public byte[] RemoveSlashR(byte[] oldInfo)
    {
        bool slashRemoved = false;


        for (int i = 0; i < oldInfo.Length; i++)
        {
            if (oldInfo[i] == slashR)
            {
                slashRemoved = true;
            }
        }

        if (slashRemoved)
        {
            // Sized for exactly one removed byte, which matches the single removal in the copy
            // loop below.
            byte[] newInfo = new byte[oldInfo.Length - 1];

            slashRemoved = false;
            int posNew = 0;

            for (int i = 0; i < oldInfo.Length; i++)
            {
                if (oldInfo[i] == slashR && !slashRemoved)
                {
                    slashRemoved = true;
                }
                else
                {
                    newInfo[posNew] = oldInfo[i];
                    posNew++;
                }
            }
            return newInfo;
        }
        else
            return oldInfo;
    }

    /// <summary>
    /// Writes the string as UTF-8 with the first carriage return removed; GetBytes does not emit a
    /// byte-order mark, so none reaches the stream.
    /// </summary>
    static public void AddText(Stream fs, string value)
    {
        // The true argument only affects GetPreamble, which is never called, so no byte-order mark
        // is produced.
        byte[] info = new UTF8Encoding(true).GetBytes(value);
        byte[] newInfo = RemoveSlashR(info);
        fs.Write(newInfo, 0, newInfo.Length);
    }
    /// <summary>
    /// Both overloads append "\n" before encoding, so every value written takes exactly one line,
    /// which is the unit the Read methods consume.
    /// </summary>
    static public void AddTextLine(Stream fs, string value)
    {
        string newValue = value + "\n";
        byte[] info = new UTF8Encoding(true).GetBytes(newValue);
        byte[] newInfo = RemoveSlashR(info);
        fs.Write(newInfo, 0, newInfo.Length);
    }
    static public void AddTextLine(BinaryWriter fs, string value)
    {
        string newValue = value + "\n";
        byte[] info = new UTF8Encoding(true).GetBytes(newValue);
        byte[] newInfo = RemoveSlashR(info);
        fs.Write(newInfo, 0, newInfo.Length);
    }

    /// <summary>
    /// Writes "T" or "F" on its own line; ReadBool treats any first character other than 'F' or 'f'
    /// as true.
    /// </summary>
    static public void WriteBool(BinaryWriter fs, bool pval)
    {
        if (pval)
        {
            AnimNode.AddTextLine(fs, AnimNode.trueStringShort);
        }
        else
        {
            AnimNode.AddTextLine(fs, AnimNode.falseStringShort);
        }
    }

    /// <summary>
    /// Reads one line into a new array and parses it with BuildFloat, which accepts '.' or ',' as
    /// the decimal mark and an 'E' exponent.
    /// </summary>
    static public float ReadFloat(BinaryReader sr)
    {
        int endIndex = 0;
        char[] readChars = ReadCharArray(sr, ref endIndex);
        return BuildFloat(readChars, endIndex);
    }

    static public int ReadInt(BinaryReader sr)
    {
        int endIndex = 0;
        char[] readChars = ReadCharArray(sr, ref endIndex);
        return BuildInt(readChars, endIndex);
    }
    /// <summary>
    /// Parses the whole line with Convert.ToInt64 under en-US culture; on any parse failure it
    /// returns -1 and sets readFailed.
    /// </summary>
    static public long ReadLong(BinaryReader sr)
    {
        string readString = ReadString(sr);

        long value = -1;
        try
        {
            value = Convert.ToInt64(readString, englishCulture);
        }
        catch (Exception)
        {
            AnimNode.readFailed = true;
        }


        return value;
    }

    /// <summary>
    /// Only the first character counts: 'F' or 'f' gives false and anything else gives true, so
    /// "False" reads as false and "T" or "True" as true.
    /// </summary>
    static public bool ReadBool(BinaryReader sr)
    {
        int endIndex = 0;

        char[] readChars = ReadCharArray(sr, ref endIndex);
        if (readChars[0] == falseChar || readChars[0] == falseLowerChar)
        {
            return false;
        }
        else
        {
            return true;
        }
    }

    /// <summary>
    /// Reads two lines, the X value first, then the Y value.
    /// </summary>
    static public Vector2 ReadVector2(BinaryReader sr)
    {
        float vx = ReadFloat(sr);
        float vy = ReadFloat(sr);

        return new Vector2(vx, vy);
    }

    /// <summary>
    /// Returns null at end of stream. Otherwise it reads up to 256 kept characters or up to '\n'; a
    /// '\r' is dropped because the index does not advance, so the next character overwrites it.
    /// </summary>
    static public string ReadString(BinaryReader sr)
    {
        if (sr.PeekChar() == -1)
            return null;

        int readIndex = 0;

        char[] checkChars = new char[readCharsMax];
        while (readIndex < readCharsMax)
        {
            checkChars[readIndex] = sr.ReadChar();
            // The '\n' stays in the buffer at readIndex, and the trim below cuts the string at
            // that point.
            if (checkChars[readIndex] == '\n')
            {
                break;
            }
            else if (checkChars[readIndex] != '\r')
            {
                readIndex++;
            }
        }

        // The string spans all 256 slots, including unused '\0' padding, so it is cut at the first
        // '\n'; no earlier slot can hold one, because the loop stops there.
        string retString = new string(checkChars);

        int carriageIndex = retString.IndexOf('\n');
        int length = retString.Length;

        retString = retString.Remove(carriageIndex, length - carriageIndex);

        return retString;
    }


    /// <summary>
    /// These four wrappers only forward to the plain readers, which already accept both '.' and ','
    /// as the decimal mark.
    /// </summary>
    static public float ReadFloatInternational(BinaryReader sr)
    {
        return ReadFloat(sr);
    }

    static public int ReadIntInternational(BinaryReader sr)
    {
        return ReadInt(sr);
    }

    static public long ReadLongInternational(BinaryReader sr)
    {
        return ReadLong(sr);
    }

    static public bool ReadBoolInternational(BinaryReader sr)
    {
        return ReadBool(sr);
    }

    /// <summary>
    /// Returns a new buffer and sets index to the number of kept characters, not counting '\n' and
    /// with '\r' dropped; it returns null at end of stream and leaves index unchanged.
    /// </summary>
    static public char[] ReadCharArray(BinaryReader sr, ref int index)
    {
        if (sr.PeekChar() == -1)
            return null;

        index = 0;
        char[] checkChars = new char[readCharsMax];
        while (index < readCharsMax)
        {
            checkChars[index] = sr.ReadChar();
            if (checkChars[index] == '\n')
            {
                break;
            }
            else if (checkChars[index] != '\r')
            {
                index++;
            }
        }
        return checkChars;
    }

    /// <summary>
    /// Looks for the first uppercase 'E' before endIndex; a lowercase 'e' is not recognised. If
    /// found, endIndex is moved back to the 'E' so the mantissa parse stops there, and the
    /// characters after it go through BuildInt. With no 'E', it returns 1 and endIndex is
    /// unchanged.
    /// </summary>
    static public int FindExponent(char[] charArray, ref int endIndex)
    {
        bool seperatorFound = false;
        int exponentIndex = 0;
        int seperatorIndex = 0;
        int exponent = 1;
        for (int i = 0; i < endIndex; i++)
        {
            if (seperatorFound == false && charArray[i] == 'E')
            {
                seperatorFound = true;
                seperatorIndex = i;
            }
            else if (seperatorFound)
            {
                floatChar[exponentIndex] = charArray[i];
                exponentIndex++;
            }
        }
        if (seperatorFound)
        {
            // Because endIndex is passed by ref, BuildFloat's loop now reads only the mantissa.
            endIndex = seperatorIndex;
            exponent = BuildInt(floatChar, exponentIndex);
        }

        return exponent;
    }

    /// <summary>
    /// Parses right to left. Each digit adds digit times the place value, then the place value
    /// grows tenfold; a '.' or ',' divides the total so far by the place value and resets it. For
    /// "-12.5": 5, then 0.5, then 2.5, then 12.5, and '-' gives -12.5.
    /// </summary>
    static public float BuildFloat(char[] charArray, int endIndex)
    {
        int exponent = FindExponent(charArray, ref endIndex);

        float retVal = 0;
        int intVal = 0;
        float scaleVal = 1.0f;

        for (int i = endIndex - 1; i >= 0; i--)
        {
            // Everything read so far lies right of the decimal mark, so dividing by the place
            // value turns it into the fraction: "25" becomes 0.25 when the '.' is reached.
            if (charArray[i] == '.')
            {
                retVal /= scaleVal;
                scaleVal = 1;
            }
            else if (charArray[i] == ',')
            {
                retVal /= scaleVal;
                scaleVal = 1;
            }
            else if (charArray[i] == '-')
            {
                retVal = -retVal;
            }
            else if (charArray[i] == '\r')
            {
                ;
            }
            else
            {
                intVal = charArray[i] - '0';
                retVal += intVal * scaleVal;

                scaleVal *= 10;
            }
        }

        // Scaling is applied only when FindExponent returned something other than its no-exponent
        // value of 1. "1.5E3" parses the mantissa 1.5, then multiplies by 1000 to give 1500.
        if (exponent != 1)
        {
            scaleVal = (float)Math.Pow(10, exponent);
            retVal *= scaleVal;
        }

        return retVal;
    }

    /// <summary>
    /// Fills the shared readChars buffer from the byte array and parses only the endIndex kept
    /// characters, so stale characters beyond them are ignored.
    /// </summary>
    static public float ReadFloat(ByteArray sr)
    {
        int endIndex = 0;
        ReadBytes(sr, ref endIndex);
        return BuildFloat(readChars, endIndex);
    }

    /// <summary>
    /// Parses right to left: digits add digit times the place value, '-' negates what has been
    /// read, and '+' is skipped. For "-42": 2, then 42, then -42. An exponent such as "+03" gives
    /// 3.
    /// </summary>
    static public int BuildInt(char[] charArray, int endIndex)
    {
        int retVal = 0;

        int intVal = 0;
        int scaleVal = 1;

        for (int i = endIndex - 1; i >= 0; i--)
        {
            if (charArray[i] == '-')
            {
                retVal = -retVal;
            }
            else if (charArray[i] == '+')
            {
                ;
            }
            else if (charArray[i] == ',')
            {
                // A comma throws away the digits to its right and flags the read as failed, so
                // "1,5" gives 1 and sets readFailed.
                retVal = 0;
                scaleVal = 1;
                AnimNode.readFailed = true;
            }
            else
            {
                intVal = charArray[i] - '0';
                retVal += intVal * scaleVal;

                scaleVal *= 10;
            }
        }

        return retVal;
    }

    static public int ReadInt(ByteArray sr)
    {
        int endIndex = 0;
        ReadBytes(sr, ref endIndex);
        return BuildInt(readChars, endIndex);
    }


    static public long ReadLong(ByteArray sr)
    {
        string readString = ReadString(sr);
        long value = -1;
        try
        {
            value = Convert.ToInt64(readString, englishCulture);
        }
        catch (Exception)
        {
            AnimNode.readFailed = true;
        }

        return value;
    }

    /// <summary>
    /// Unlike the BinaryReader version, only an uppercase 'F' reads as false here; "f" reads as
    /// true.
    /// </summary>
    static public bool ReadBool(ByteArray sr)
    {
        int endIndex = 0;

        char[] readChars = ReadBytes(sr, ref endIndex);
        if (readChars[0] == AnimNode.falseChar)
        {
            return false;
        }
        else
        {
            return true;
        }
    }

    static public Vector2 ReadVector2(ByteArray sr)
    {
        float vx = ReadFloat(sr);
        float vy = ReadFloat(sr);

        return new Vector2(vx, vy);
    }

    static public string ReadString(ByteArray sr)
    {
        return ReadBytesAsString(sr);
    }

    /// <summary>
    /// Returns null when the read position has reached maxBytes. Each byte becomes one char as it
    /// stands, so multi-byte UTF-8 characters are not decoded. A line may end in "\n", "\r" or
    /// "\r\n"; a '\n' right after '\r' is consumed so the next read starts on the next line.
    /// </summary>
    static public string ReadBytesAsString(ByteArray sr)
    {
        if (sr.arrayIndex == sr.maxBytes)
        {
            return null;
        }

        int readIndex = 0;

        bool carriageReturn = false;

        while (readIndex < readCharsMax)
        {
            // Writes into the shared static buffer, so slots past the terminator still hold
            // characters from earlier reads; the cut below removes them.
            readChars[readIndex] = (char)sr.array[sr.arrayIndex];
            sr.arrayIndex++;
            if (readChars[readIndex] == '\n')
            {
                break;
            }
            else if (readChars[readIndex] == slashR)
            {
                carriageReturn = true;
                break;
            }
            else
            {
                readIndex++;
            }
        }


        string retString = new string(readChars);

        int carriageIndex = 0;

        // The terminator sits at readIndex, and no earlier slot holds '\r' or '\n', so IndexOf
        // finds exactly the end of this line.
        if (carriageReturn)
        {
            carriageIndex = retString.IndexOf(slashR);
            //throw away the \n
            if (sr.array[sr.arrayIndex] == 10)
            {
                sr.arrayIndex++;
            }
        }
        else
        {
            carriageIndex = retString.IndexOf('\n');
        }
        int length = retString.Length;

        retString = retString.Remove(carriageIndex, length - carriageIndex);

        return retString;
    }

    /// <summary>
    /// Does the same line read as ReadBytesAsString, but returns the shared readChars buffer and
    /// sets index to the line length instead of building a string; it returns null, with index 0,
    /// at the end of the data.
    /// </summary>
    static public char[] ReadBytes(ByteArray sr, ref int index)
    {
        index = 0;

        bool carriageReturn = false;

        if (sr.arrayIndex == sr.maxBytes)
        {
            return null;
        }

        while (index < readCharsMax)
        {
            readChars[index] = (char)sr.array[sr.arrayIndex];
            sr.arrayIndex++;
            if (readChars[index] == '\n')
            {
                break;
            }
            else if (readChars[index] == slashR)
            {
                carriageReturn = true;
                break;
            }
            else
            {
                index++;
            }
        }

        // Consuming the '\n' of a "\r\n" pair keeps the next read from returning an empty line.
        if (carriageReturn)
        {
            if (sr.array[sr.arrayIndex] == 10)
            {
                sr.arrayIndex++;
            }
        }
        return readChars;
    }
}
