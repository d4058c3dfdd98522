/*
 * Holds one animation clip: a frame range, a looping flag and a tree of channel lists shaped like
 * a skeleton's joint hierarchy. BuildTree walks the reference pose's joints, creating one
 * AnimChannelList per joint and taking channel data from an earlier list with the same joint id.
 * TrimFrames and NormalizeFrameBounds then recurse through that tree, applying one change to every
 * node. Save writes header fields as text lines before the skeleton's data, and LoadHeader must
 * read the name before Load reads the rest in the same order.
 */
using System.Linq;
using Microsoft.Xna.Framework;

public class AnimClip
{
    public static int publicListIndex = 0;
    public static Skeleton publicSkel = null;
    public static LowGame publicGame = null;
    private static Microsoft.Xna.Framework.Content.ContentManager currentContentMan = null;
    public static Microsoft.Xna.Framework.Content.ContentManager CurrentContentMan
    {
        get { return currentContentMan; }
        set { currentContentMan = value; }
    }

    public static float defaultPlaySpeed = 1.0f; // Frames play divided by 30
    public static float playSpeedMult = 0.02f;

    protected int listIndex;
    public int ListIndex
    {
        get { return listIndex; }
        set { listIndex = value; }
    }

    protected string gameplayName = string.Empty;
    public string GameplayName
    {
        get { return gameplayName; }
        set { gameplayName = value; }
    }

    protected string refPoseName = string.Empty;
    public string RefPoseName
    {
        get { return refPoseName; }
        set { refPoseName = value; }
    }

    protected int frameStart;
    public int FrameStart
    {
        get { return frameStart; }
        set { frameStart = value; }
    }
    protected int frameEnd;
    public int FrameEnd
    {
        get { return frameEnd; }
        set { frameEnd = value; }
    }
    protected bool looping = true;
    public bool Looping
    {
        get { return looping; }
        set { looping = value; }
    }
    protected AnimChannelList channelList;
    public AnimChannelList ChannelList { get { return channelList; } }
    public float fileVersion = 0.0f;
    public static float oldFileVersion = 0.0f;
    /// <summary>
    /// Each construction also resets the shared static oldFileVersion.
    /// </summary>
    public AnimClip(int newListIndex)
    {
        listIndex = newListIndex;
        oldFileVersion = 0.1f;
        fileVersion = 0.11f; // Save/Load adds skeleton
    }

    /// <summary>
    /// addList is the root, set on the first call; addTo is the node that new siblings attach to;
    /// oldList is the node just built, which becomes the parent when parentStartChild is true.
    /// </summary>
    private void RecursiveBuildTree(ref AnimChannelList addList, AnimChannelList addTo, AnimChannelList oldList, AnimChannelList originalList, 
        AnimNode matchJoint, bool parentStartChild)
    {
        // Recursively build animclip channel list with data / looped / etc. from refPose channel list.
        AnimChannelList newList = new AnimChannelList(listIndex, matchJoint.id, this);
        
        // Copy variables
        if (originalList != null)
        {
            // The channel head of the node with the same joint id in originalList is assigned to
            // the new node; joints with no match keep none.
            AnimChannelList matchInOriginal = null;
            AnimChannelList.RecursiveFindByJointId(originalList, matchJoint.id, ref matchInOriginal);
            if (matchInOriginal != null)
            {
                newList.ChannelHead = matchInOriginal.ChannelHead;
                if (newList.ChannelHead != null)
                {
                    // The channel now belongs to this clip, so it loops by this clip's settings.
                    newList.ChannelHead.ParentList = newList;
                }
            }
        }

        // The first call makes the new node both the root and the attach point for its children.
        bool firstValue = false;
        if (addList == null)
        {
            firstValue = true;
            addList = newList;
            addTo = newList;
        }
        else
        {
            // A first child attaches to its joint's parent node, passed in as oldList; a sibling
            // attaches to the same addTo as the node before it.
            if (parentStartChild == true)
            {
                if (oldList != null)
                {
                    addTo = oldList;
                }
            }
            addTo.SetChildDirect(newList);
        }

        bool hasStart = matchJoint.StartChild != null;
        bool hasNext = matchJoint.Next != null;

        // The root joint's Next siblings are never visited, so only the tree under JointStart is
        // built. Siblings are handled before children, and each recursion gets its own copies of
        // addTo and oldList.
        if (firstValue == false && hasNext == true)
        {
            oldList = newList;
            RecursiveBuildTree(ref addList, addTo, oldList, originalList, matchJoint.Next, false);
        }

        if (hasStart == true)
        {
            oldList = newList;

            RecursiveBuildTree(ref addList, addTo, oldList, originalList, matchJoint.StartChild, true);
        }
    }

    public void BuildTree(Skeleton refPose, AnimChannelList originalList)
    {
        AnimChannelList newList = null;

        if (refPose != null && refPose.JointStart != null)
        {
            AnimChannelList oldList = null;
            RecursiveBuildTree(ref newList, null, oldList, originalList, refPose.JointStart, false);
        }

        // With no reference pose or no joints, channelList becomes null, and the trim and normalize
        // methods have no channels to change.
        channelList = newList;
    }

    /// <summary>
    /// Visits each node depth first, children before siblings; recursion depth grows with both
    /// nesting and sibling count.
    /// </summary>
    private void RecursiveTrimFrames(AnimChannelList trimList, float newStart, float newEnd)
    {
        trimList.TrimFrames(newStart, newEnd);

        if (trimList.StartChild != null)
        {
            RecursiveTrimFrames(trimList.StartChild, newStart, newEnd);
        }
        if (trimList.Next != null)
        {
            RecursiveTrimFrames(trimList.Next, newStart, newEnd);
        }
    }

    public void TrimFrames(float newStart, float newEnd)
    {
        if (channelList != null)
        {
            RecursiveTrimFrames(channelList, newStart, newEnd);
        }
    }

    private void RecursiveNormalizeFrameBounds(AnimChannelList animList, int frameDifference)
    {
        animList.NormalizeFrameBounds(frameDifference);

        if (animList.StartChild != null)
        {
            RecursiveNormalizeFrameBounds(animList.StartChild, frameDifference);
        }
        if (animList.Next != null)
        {
            RecursiveNormalizeFrameBounds(animList.Next, frameDifference);
        }
    }

    /// <summary>
    /// Shifts the clip so it starts at frame 1 while keeping its length, e.g. start 10 and end 40
    /// become 1 and 31, and each channel list receives the shift of 9.
    /// </summary>
    public void NormalizeFrameBounds()
    {
        int frameSize = FrameEnd - FrameStart;
        int difference = frameStart - 1;
        FrameStart = 1;
        FrameEnd = frameSize + FrameStart;

        if (channelList != null)
        {
            RecursiveNormalizeFrameBounds(channelList, difference);
        }
    }

    /// <summary>
    /// Writes name, version, looping flag, start and end as text lines, then hands the stream and
    /// the current fileVersion to the skeleton for the animation data.
    /// </summary>
    public void Save(System.IO.FileStream fs, Skeleton useSkel)
    {
        AnimNode.AddTextLine(fs, GameplayName);
        AnimNode.AddTextLine(fs, fileVersion.ToString());
        AnimNode.AddTextLine(fs, looping.ToString());
        AnimNode.AddTextLine(fs, FrameStart.ToString());
        AnimNode.AddTextLine(fs, FrameEnd.ToString());
        useSkel.SaveAnim(fs, fileVersion);
    }

    /// <summary>
    /// Reads only the first line Save wrote; Load expects the stream positioned just after it.
    /// </summary>
    public void LoadHeader(ByteArray sr)
    {
        GameplayName = AnimNode.ReadString(sr);
    }

    public void Load(ByteArray sr, Skeleton useSkel, Microsoft.Xna.Framework.Content.ContentManager contentMan)
    {
        // The version read here only steers the skeleton's parsing; it is not stored into
        // fileVersion.
        float saveVersion = AnimNode.ReadFloat(sr);
        Looping = AnimNode.ReadBool(sr);
        FrameStart = AnimNode.ReadInt(sr);
        FrameEnd = AnimNode.ReadInt(sr);
        useSkel.LoadAnimSearch(sr, saveVersion, contentMan);
    }
}
