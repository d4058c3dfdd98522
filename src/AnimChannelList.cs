/*
 * Builds a tree of per-joint channel lists for one animation clip, where each node may own an
 * AnimChannel of keyframes. Siblings are chained through next/prev, and children hang off
 * startChild as their own sibling chain, with a parent back-link. Most query and edit methods
 * forward to the head channel when it exists, and otherwise return false, 0 or null. Save writes a
 * has-channel flag, the joint id and then the channel, and Load and LoadHeader read them back in
 * that same order.
 */
using System.IO;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Audio;
using Microsoft.Xna.Framework.Input;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Content;
using EHelp;

public class AnimChannelList
{
    public AnimChannel ChannelHead { get { return head; } set { head = value; } }
    /// <summary>
    /// Null means this joint has no keyframes. It is created on first insert or on load.
    /// </summary>
    protected AnimChannel head;

    public AnimChannelList StartChild { get { return startChild; } }
    /// <summary>
    /// First child only. Further children are reached through that child's next links.
    /// </summary>
    protected AnimChannelList startChild;

    public AnimChannelList Next { get { return next; } }
    protected AnimChannelList next;

    public AnimChannelList Prev { get { return prev; } }
    protected AnimChannelList prev;

    public AnimChannelList Parent { get { return parent; } set { parent = value; } }
    protected AnimChannelList parent;

    public AnimClip OwnerClip { get { return ownerClip; } set { ownerClip = value; } }
	protected AnimClip ownerClip;

    /// <summary>
    /// Stays -1 until the constructor assigns it. RecursiveFindByJointId matches against this
    /// value.
    /// </summary>
    public int jointId = -1;
    // This is the index of the animation this channel list is a part of
    public int animClipIndex = -1;

    public AnimChannelList(int newAnimClipIndex, int newJointId, AnimClip newOwnerClip)
    {
        animClipIndex = newAnimClipIndex;
        jointId = newJointId;
        ownerClip = newOwnerClip;
    }

    /// <summary>
    /// Creates the channel lazily on the first keyframe, then forwards the frame with a null third
    /// argument.
    /// </summary>
    public void AddNewInfo(float newFrameNum, JointSpaceInfo newInfo)
    {
        if (head == null)
        {
            head = new AnimChannel(this);
        }

        head.AddNode(newFrameNum, newInfo, null);
    }

    public void AddNode(AnimChannelNode newNode)
    {
        if (head == null)
        {
            head = new AnimChannel(this);
        }

        head.AddNode(newNode);
    }

    /// <summary>
    /// Returns null when there is no channel, otherwise whatever the channel's DeleteFrame returns.
    /// </summary>
    public AnimChannelNode DeleteFrame(float newFrameNum, float newVal)
    {
        if (head != null)
        {
            return head.DeleteFrame(newFrameNum);
        }
        return null;
    }

    public bool CopyFrame(float newFrameNum,ref AnimChannelNode destNode)
    {
        // Starting at false and OR-ing once means the result is the channel's answer, or false
        // without a channel.
        bool copied = false;

        if (head != null)
        {
            copied |= head.CopyFrame(newFrameNum,ref destNode);
        }

        return copied;
    }

    public bool FrameExists(float newFrameNum)
    {
        if (head != null)
        {
            return head.FrameExists(newFrameNum);
        }

        return false;
    }

    /// <summary>
    /// Walks next links to the last sibling, recursing once per sibling. Node must be non-null.
    /// </summary>
    public static AnimChannelList RecursiveFindNextEnd(AnimChannelList node)
    {
        // Get the last one
        if( node.next == null )
        {
            return node;
        }
        else
        {
            return AnimChannelList.RecursiveFindNextEnd(node.next);
        }
    }

    /// <summary>
    /// Appends at the end of the child chain, so children keep insertion order. Each append walks
    /// the whole chain.
    /// </summary>
    public void SetChildDirect(AnimChannelList newChild)
    {
        newChild.parent = this;
        if (startChild == null) { startChild = newChild; }
        else
        {
            AnimChannelList end = AnimChannelList.RecursiveFindNextEnd(startChild);
            end.next = newChild;
            newChild.prev = end;
        }
    }

    /// <summary>
    /// Depth-first over siblings, then children. Every match overwrites foundList, so the last
    /// match visited wins. If there is no match, foundList keeps the value the caller passed in.
    /// </summary>
    public static void RecursiveFindByJointId(AnimChannelList clist, int findId, ref AnimChannelList foundList)
    {
        if (clist.jointId == findId)
        {
            foundList = clist;
        }

        if (clist.Next != null)
        {
            AnimChannelList.RecursiveFindByJointId(clist.Next, findId, ref foundList);
        }

        if (clist.StartChild != null)
        {
            AnimChannelList.RecursiveFindByJointId(clist.StartChild, findId, ref foundList);
        }
    }

    public bool GetInfo(float frameNum, ref JointSpaceInfo info)
    {
        if (head != null)
        {
            return head.GetInfo(frameNum, ref info);
        }

        return false;
    }

    public bool GetKeyframeInfo(float frameNum, ref JointSpaceInfo info)
    {
        if (head != null)
        {
            return head.GetKeyframeInfo(frameNum, ref info);
        }

        return false;
    }

    public bool GetEditorInfo(float frameNum, ref JointSpaceInfo info)
    {
        if (head != null)
        {
            return head.GetEditorInfo(frameNum, ref info);
        }

        return false;
    }

    /// <summary>
    /// Without a channel this returns 0, the same value as a real keyframe at frame 0.
    /// </summary>
    public float GetPreviousKeyframe(float frameNum)
    {
        if (head != null)
        {
            return head.GetPreviousKeyframe(frameNum);
        }
        
        return 0;
    }

    public float GetAdjacentKeyframe(float frameNum, AnimChannel.DIRECTION direction)
    {
        if (head != null)
        {
            return head.GetAdjacentKeyframe(frameNum, direction);
        }

        return 0;
    }

    public void CalcTangents(int changedFrame)
    {
        if (head != null)
        {
            head.CalcTangents(changedFrame);
        }
    }

    public void TrimFrames(float newStart, float newEnd)
    {
        if (head != null)
        {
            head.TrimFrames(newStart, newEnd);
        }
    }

    public void NormalizeFrameBounds(int frameDifference)
    {
        if (head != null)
        {
            head.NormalizeFrameBounds(frameDifference);
        }
    }

    public void Save(FileStream fs, float version)
    {
        // Written as a text line of "True" or "False", followed by the joint id. Load reads both
        // before any channel data.
        bool hasChannel = (head != null);
        AnimNode.AddTextLine(fs, hasChannel.ToString());
        AnimNode.AddTextLine(fs, jointId.ToString());
        if (hasChannel == true)
        {
            head.Save(fs, version);
        }
    }

    public static bool LoadHeader(ByteArray sr, float version, ContentManager contentMan, ref int jointId)
    {
        // Reads only the flag and joint id that Save wrote. Any channel data that follows is left
        // unread in sr.
        bool hasChannel = AnimNode.ReadBool(sr);
        jointId = AnimNode.ReadInt(sr);
        return hasChannel;
    }

    public void LoadSearch(ByteArray sr, float version, ContentManager contentMan)
    {
        // Always replaces any existing head with a fresh channel before searching.
        head = new AnimChannel(this);
        AnimChannel.LoadSearch(head, sr, version, contentMan);
    }

    public void Load(ByteArray sr, float version,ContentManager contentMan)
    {
        // Mirrors Save's order: flag, joint id, then the channel only if the flag was set.
        bool hasChannel = AnimNode.ReadBool(sr);
        this.jointId = AnimNode.ReadInt(sr);

        if (hasChannel == true)
        {
            head = new AnimChannel(this);
            head.Load(sr, version,contentMan);
        }
    }
}
