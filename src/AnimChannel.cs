/*
 * Keeps one animated channel's keys in a doubly linked list of AnimChannelNode ordered by frame,
 * with nodeHead and nodeTail marking its ends and parentList leading to the owning clip's Looping
 * and FrameEnd. GetInfo and GetEditorInfo find the key span that holds a frame and pass it to
 * BlendInfo, which interpolates toward the next key with Hermite tangents and wraps to the first
 * key on a looping clip. Editing calls add, delete, trim or shift keys, and CalcTangents with
 * LevelTangent rebuilds the smooth tangents those blends read. Save writes the keys as lines, one
 * block per value type, and Load and LoadSearch read the same layout back.
 */
using System.IO;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;
using Microsoft.Xna.Framework.Content;

public class AnimChannel
{
    public AnimChannel Next
    {
        get { return next; }
        set { next = value; }
    }
    public AnimChannel Prev
    {
        get { return prev; }
        set { prev = value; }
    }
    public AnimChannelNode NodeHead
    {
        get { return nodeHead; }
        set { nodeHead = value; }
    }
    public AnimChannelNode NodeTail
    {
        get { return nodeTail; }
        set { nodeTail = value; }
    }
    public AnimChannelList ParentList
    {
        get { return parentList; }
        set { parentList = value; }
    }
    //----
    protected AnimChannelList parentList;
    protected AnimChannel next = null;
    protected AnimChannel prev = null;
    protected AnimChannelNode nodeHead = null;
    /// <summary>
    /// nodeTail must name the last key: AddNode, DeleteFrame and TrimFrames move it, and the
    /// looping neighbour lookups in LevelTangent and CalcTangents read it.
    /// </summary>
    protected AnimChannelNode nodeTail = null;
    public AnimChannel(AnimChannelList newList)
    {
        parentList = newList;
    }
    /// <summary>
    /// Writes into info the value at frameNum inside the span that starts at checkNode. The target
    /// is checkNode.Next or, past the last key of a looping clip, nodeHead placed one loop later at
    /// nodeHead.FrameNum + FrameEnd - 1. For keys at 10 and 20 and frameNum 15 the weight is (15 -
    /// 10) / 10 = 0.5. With FrameEnd 30, a last key at 25 and a head at 1, destFrame is 30, so
    /// frame 27 gives weight 0.4.
    /// </summary>
    private void BlendInfo(AnimChannelNode checkNode, float frameNum, ref JointSpaceInfo info)
    {
        JointSpaceInfo nextInfo = null;
        float destFrame = -1.0f;
        JointSpaceInfo nextInX = null;
        JointSpaceInfo nextInY = null;

        AnimChannelNode nextNode = checkNode.Next;
        bool nextNodeLooped = false;
        if(nextNode == null && parentList.OwnerClip.Looping)
        {
            nextNode = nodeHead;
            nextNodeLooped = true;
        }
        
        // At frame 0 or below, or when there is no next key, no target is chosen and info becomes
        // a plain copy of this key.
        if (nextNode != null && frameNum > 0)
        {
            nextInfo = nextNode.NodeInfo;
            if (nextNodeLooped)
            {
                destFrame = nextNode.FrameNum + parentList.OwnerClip.FrameEnd - 1;
            }
            else
            {
                destFrame = nextNode.FrameNum;
            }
            nextInX = nextNode.tangentInX;
            nextInY = nextNode.tangentInY;
        }
        
        if (nextInfo != null)
        {
            info.Copy(checkNode.NodeInfo);

            float frameDiff = destFrame - checkNode.FrameNum;
            // This test guards the division: a destFrame that is not after this key leaves info as
            // the plain copy made above.
            if (frameDiff > 0)
            {
                float weight = (frameNum - checkNode.FrameNum) / frameDiff;
                info.BlendHermite(nextInfo, weight, checkNode.FrameNum, destFrame, nextInX, nextInY, checkNode.tangentOutX, checkNode.tangentOutY);
            }
        }
        else
        {
            info.Copy(checkNode.NodeInfo);
        }
    }
    /// <summary>
    /// Returns false and leaves info untouched when frameNum is before the first key, or when the
    /// only match is a last key at frame 0. Past the last key the last span is used, so BlendInfo
    /// either wraps on a looping clip or holds the last value.
    /// </summary>
    public bool GetInfo(float frameNum, ref JointSpaceInfo info)
    {
        for (AnimChannelNode checkNode = nodeHead; checkNode != null; checkNode = checkNode.Next)
        {
            if ((frameNum >= checkNode.FrameNum) && ((checkNode.Next == null) || (frameNum < checkNode.Next.FrameNum)) // inside nodes
                && (checkNode.FrameNum != 0 || checkNode.Next != null)) // not a lone node at frame zero
            {
                BlendInfo(checkNode, frameNum, ref info);
                return true;
            }
        }
        return false;
    }
    /// <summary>
    /// Only an exact frame match counts here; a frame between keys returns false instead of being
    /// interpolated.
    /// </summary>
    public bool GetKeyframeInfo(float frameNum, ref JointSpaceInfo info)
    {
        for (AnimChannelNode checkNode = nodeHead; checkNode != null; checkNode = checkNode.Next)
        {
            if (frameNum == checkNode.FrameNum)
            {
                info.Copy(checkNode.NodeInfo);
                return true;
            }
        }
        return false;
    }
    /// <summary>
    /// Like GetInfo, except that a key at frame 0 is never used as a span start. So frames from 0
    /// up to the next key return false rather than blending out of that key.
    /// </summary>
    public bool GetEditorInfo(float frameNum, ref JointSpaceInfo info)
    {
        for (AnimChannelNode checkNode = nodeHead; checkNode != null; checkNode = checkNode.Next)
        {
            if (checkNode.FrameNum != 0 && (frameNum >= checkNode.FrameNum) && ((checkNode.Next == null) || (frameNum < checkNode.Next.FrameNum)))
            {
                BlendInfo(checkNode, frameNum, ref info);
                return true;
            }
        }
        return false;
    }
    /// <summary>
    /// Gives the tangent as the raw frame and value differences between two keys, and callers scale
    /// it. Frames 10 and 20 with values 2 and 6 give (10, 4).
    /// </summary>
    public static void CalcTan(float val, float nextVal, float currFrame, float nextFrame,
    ref float setTanX, ref float setTanY)
    {
        setTanX = nextFrame - currFrame;
        setTanY = nextVal - val;
    }

    /// <summary>
    /// Sets a smooth tangent for one value type on one key, using its neighbouring keys. On a
    /// looping clip the missing neighbour wraps to the other end of the list, placed one loop away
    /// as in BlendInfo.
    /// </summary>
    public void LevelTangent(AnimChannelNode checkNode, JointSpaceInfo.InfoType infoType)
    {
        // Each of the two checks below wraps only on a looping clip, and only when the other
        // neighbour is not already the key at the far end. In a two-key list, neither end takes
        // the same key as both of its neighbours. prevShift and nextShift treat a wrapped key as
        // one loop (FrameEnd - 1) earlier or later, which matches the destFrame that BlendInfo
        // uses.
        AnimChannelNode prevTan = checkNode.Prev;
        AnimChannelNode nextTan = checkNode.Next;
        float prevShift = 0;
        float nextShift = 0;
        if (prevTan == null && parentList.OwnerClip.Looping)
        {
            if(nextTan == null || (nextTan.FrameNum != nodeTail.FrameNum))
            {
                prevTan = nodeTail;
                prevShift = -(parentList.OwnerClip.FrameEnd - 1);
            }
        }
        if (nextTan == null && parentList.OwnerClip.Looping)
        {
            if (prevTan == null || (prevTan.FrameNum != nodeHead.FrameNum))
            {
                nextTan = nodeHead;
                nextShift = parentList.OwnerClip.FrameEnd - 1;
            }
        }

        Vector2 tan;
        // With both neighbours, the tangent is half their span and is the same on both sides.
        // Neighbours at frame 10 value 2 and frame 20 value 6 give (5, 2) for in and out.
        if (prevTan != null && nextTan != null)
        {
            tan = Vector2.Zero;
            CalcTan(prevTan.NodeInfo.GetValue(infoType), nextTan.NodeInfo.GetValue(infoType),
                    prevTan.FrameNum + prevShift, nextTan.FrameNum + nextShift, ref tan.X, ref tan.Y);
            tan *= 0.500f;
            checkNode.tangentInX.SetValueNoScale(infoType, tan.X);
            checkNode.tangentInY.SetValue(infoType, tan.Y);
            checkNode.tangentOutX.SetValueNoScale(infoType, tan.X);
            checkNode.tangentOutY.SetValue(infoType, tan.Y);
        }
        else if (prevTan != null)
        {
            tan = Vector2.Zero;
            CalcTan(prevTan.NodeInfo.GetValue(infoType), checkNode.NodeInfo.GetValue(infoType),
                            prevTan.FrameNum + prevShift, checkNode.FrameNum, ref tan.X, ref tan.Y);
            tan *= 0.500f;
            checkNode.tangentInX.SetValueNoScale(infoType, tan.X);
            checkNode.tangentInY.SetValue(infoType, tan.Y);
        }
        else if (nextTan != null)
        {
            tan = Vector2.Zero;
            CalcTan(checkNode.NodeInfo.GetValue(infoType), nextTan.NodeInfo.GetValue(infoType),
                            checkNode.FrameNum, nextTan.FrameNum + nextShift, ref tan.X, ref tan.Y);
            tan *= 0.500f;
            checkNode.tangentOutX.SetValueNoScale(infoType, tan.X);
            checkNode.tangentOutY.SetValue(infoType, tan.Y);
        }
        else
        {
            checkNode.tangentInX.SetValueNoScale(infoType, checkNode.FrameNum);
            checkNode.tangentInY.SetValue(infoType, 0);
            checkNode.tangentOutX.SetValueNoScale(infoType, checkNode.FrameNum);
            checkNode.tangentOutY.SetValue(infoType, 0);
        }
    }
    /// <summary>
    /// Recomputes tangents for keys at frame 1 or later. This covers the key at changedFrame, keys
    /// whose next or previous key (wrapping at the ends) is at changedFrame, and keys never updated
    /// before.
    /// </summary>
    public void CalcTangents(int changedFrame)
    {
        AnimChannelNode checkNode = nodeHead;
        AnimChannelNode firstNode = null;

        while (checkNode != null)
        {
            bool updated = false;
            AnimChannelNode nextNode = checkNode.Next;
            // Keys before frame 1 are skipped and their tangentsUpdatted flags stay as they were.
            // firstNode is the earliest key at frame 1 or later, and the last key uses it as its
            // next neighbour.
            if (checkNode.FrameNum >= 1)
            {
                if (firstNode == null)
                {
                    firstNode = checkNode;
                }

                if (nextNode == null)
                {
                    nextNode = firstNode;
                }

                // Prev ?? nodeTail makes the first key look at the last key as its previous
                // neighbour. With keys 1, 10 and 20, changedFrame 20 refreshes all three keys, and
                // changedFrame 10 also refreshes all three.
                if (checkNode.FrameNum == changedFrame || checkNode.tangentsUpdatted == false
                    || (nextNode != null && nextNode.FrameNum == changedFrame)
                    || (checkNode.Prev ?? nodeTail).FrameNum == changedFrame)
                {
                    // Every value type is levelled, not only the one that changed.
                    for (int i = 0; i < (int)JointSpaceInfo.InfoType.MAX; i++)
                    {
                        LevelTangent(checkNode, (JointSpaceInfo.InfoType)i);
                    }
                    updated = true;
                }
                
            }
            // The flag only goes from false to true here.
            checkNode.tangentsUpdatted |= updated;
            checkNode = checkNode.Next;
        }
    }
    /// <summary>
    /// Returns the key strictly before frameNum. With keys at 5 and 10, frames 7 and 10 both give 5
    /// and frame 12 gives 10. Frame 5, any earlier frame and an empty channel all give 1.
    /// </summary>
    public float GetPreviousKeyframe(float frameNum)
    {
        for (AnimChannelNode checkNode = nodeHead; checkNode != null; checkNode = checkNode.Next)
        {
            if ((frameNum > checkNode.FrameNum) && ((checkNode.Next == null) || (frameNum <= checkNode.Next.FrameNum)))
            {
                return checkNode.FrameNum;
            }
        }
        //case where not found
        return 1;
    }
    public enum DIRECTION
    {
        PREVIOUS = -1,
        NONE = 0,
        NEXT = 1,
    }
    /// <summary>
    /// An empty channel, a frame before the first key, or DIRECTION.NONE returns frameNum
    /// unchanged. Starting exactly on a key, NEXT and PREVIOUS step to the neighbouring key and
    /// wrap at the ends. With keys 5, 10 and 20, NEXT from 20 gives 5 and PREVIOUS from 5 gives 20.
    /// </summary>
    public float GetAdjacentKeyframe(float frameNum, DIRECTION direction)
    {
        AnimChannelNode checkNode = nodeHead;
        // The nodeHead null test comes first, so checkNode.FrameNum is never read on an empty
        // list.
        if (nodeHead == null || frameNum >= checkNode.FrameNum)
        {
            for (; checkNode != null; checkNode = checkNode.Next)
            {
                if (frameNum >= checkNode.FrameNum && (checkNode.Next == null || frameNum < checkNode.Next.FrameNum))
                {
                    break;
                }
            }
        }
        else
        {
            checkNode = null;
        }

        if (checkNode != null)
        {
            
            if (direction == DIRECTION.NEXT)
            {
                if (checkNode.FrameNum == frameNum)
                {
                    checkNode = checkNode.Next;
                }
                if(checkNode != null)
                {
                    return checkNode.FrameNum;
                }
                return nodeHead.FrameNum;
            }
            else if (direction == DIRECTION.PREVIOUS)
            {
                if (checkNode.FrameNum == frameNum)
                {
                    checkNode = checkNode.Prev;
                }
                if (checkNode != null)
                {
                    return checkNode.FrameNum;
                }
                // From the first key, PREVIOUS wraps to the last key.
                checkNode = nodeHead;
                while (checkNode.Next != null)
                {
                    checkNode = checkNode.Next;
                }
                return checkNode.FrameNum;
            }
        }

        return frameNum;
    }
    
    /// <summary>
    /// Inserts or overwrites a key using the node's own frame and info.
    /// </summary>
    public void AddNode(AnimChannelNode newNode)
    {
        AddNode(newNode.FrameNum, newNode.NodeInfo, newNode);
    }
    /// <summary>
    /// Keeps at most one key per frame, in frame order. A key already at newFrameNum has its info
    /// overwritten, and newNode is not linked in. Otherwise newNode, or a fresh node when it is
    /// null, goes before the first later key or after the last one. With keys 5 and 10, frame 7
    /// goes before 10 and frame 12 goes after 10.
    /// </summary>
    public void AddNode(float newFrameNum, JointSpaceInfo newInfo, AnimChannelNode newNode)
    {
        //searches for a place to add the node, going forwards in time
        AnimChannelNode checkNode = nodeHead;
        AnimChannelNode prevNode = null;
        AnimChannelNode foundNode = null;
        AnimChannelNode nextNode = null;

        for (; checkNode != null; checkNode = checkNode.Next)
        {
            if ((prevNode == null || prevNode.FrameNum < newFrameNum) && newFrameNum < checkNode.FrameNum)
            {
                nextNode = checkNode;
                break;
            }
            else if (newFrameNum == checkNode.FrameNum)
            {
                foundNode = checkNode;
                break;
            }

            prevNode = checkNode;
        }

        // we found a node, so set the information and stop
        if (foundNode != null)
        {
            foundNode.NodeInfo.Set(newInfo);
        }
        else
        {
            if (newNode == null)
            {
                newNode = new AnimChannelNode(newFrameNum);
                newNode.NodeInfo.Set(newInfo);
            }

            //new node, didn't find any other nodes this came before
            if (nodeHead == null)
            {
                nodeHead = newNode;
                nodeTail = newNode;
                newNode.Parent = this;
            }
            else
            {
                //inserting before the next node
                if (nextNode != null)
                {
                    nextNode.InsertNode(newNode);
                }
                else if (prevNode != null)
                {
                    prevNode.AddNodeEnd(newNode);
                }
            }
            // This runs for every insert case and moves nodeTail only when the new key ended up
            // last.
            if (newNode.Next == null)
            {
                nodeTail = newNode;
            }
        }
    }
    /// <summary>
    /// Unlinks the key at exactly newFrameNum and returns it, or returns null when no key has that
    /// frame. nodeTail is stepped back before Delete so that it still names the last remaining key.
    /// </summary>
    public AnimChannelNode DeleteFrame(float newFrameNum)
    {
        for (AnimChannelNode checkNode = nodeHead; checkNode != null; checkNode = checkNode.Next)
        {
            if (newFrameNum == checkNode.FrameNum)
            {
                if (checkNode == nodeTail)
                {
                    nodeTail = nodeTail.Prev;
                }
                checkNode.Delete();
                return checkNode;

            }
        }
        return null;
    }
    /// <summary>
    /// Copies the first key at exactly newFrameNum into destNode through AnimChannelNode.Copy, and
    /// ret ends the loop after that copy. When no key matches it returns false and does not touch
    /// destNode.
    /// </summary>
    public bool CopyFrame(float newFrameNum, ref AnimChannelNode destNode)
    {
        bool ret = false;
        for (AnimChannelNode checkNode = nodeHead; checkNode != null && ret == false; checkNode = checkNode.Next)
        {
            if (newFrameNum == checkNode.FrameNum)
            {
                checkNode.Copy(ref destNode);
                ret = true;
            }
        }
        return ret;
    }
    public bool FrameExists(float newFrameNum)
    {
        for (AnimChannelNode checkNode = nodeHead; checkNode != null; checkNode = checkNode.Next)
        {
            if (newFrameNum == checkNode.FrameNum)
            {
                return true;
            }
        }
        return false;
    }
    /// <summary>
    /// Removes every key outside newStart to newEnd and keeps keys that sit on either bound. After
    /// each removal the scan restarts from nodeHead rather than following the removed node's links,
    /// so each removal costs another pass over the kept keys.
    /// </summary>
    public void TrimFrames(float newStart, float newEnd)
    {
        AnimChannelNode checkNode = nodeHead;
        while (checkNode != null)
        {
            if (checkNode.FrameNum < newStart)
            {
                if (checkNode == nodeTail)
                {
                    nodeTail = nodeTail.Prev;
                }
                checkNode.Delete();
                checkNode = nodeHead;
            }
            else if (checkNode.FrameNum > newEnd)
            {
                if (checkNode == nodeTail)
                {
                    nodeTail = nodeTail.Prev;
                }
                checkNode.Delete();
                checkNode = nodeHead;
            }
            else
            {
                checkNode = checkNode.Next;
            }
        }
    }
    /// <summary>
    /// Shifts every key back by frameDifference without reordering. Keys at 11 and 20 with a
    /// difference of 10 end at 1 and 10.
    /// </summary>
    public void NormalizeFrameBounds(int frameDifference)
    {
        for (AnimChannelNode checkNode = nodeHead; checkNode != null; checkNode = checkNode.Next)
        {
            checkNode.FrameNum -= frameDifference;
        }
    }
    /// <summary>
    /// Writes the key count, then one True/False line per value type saying whether any key holds a
    /// nonzero value of that type. For each present type it writes six lines per key in list order:
    /// frame, value, in X, in Y, out X, out Y. A type whose values are all zero is written as one
    /// False line, so its tangents are not stored.
    /// </summary>
    public void Save(FileStream fs, float version)
    {
        AnimChannelNode checkNode = nodeHead;
        bool[] infoTypeExists = new bool[(int)JointSpaceInfo.InfoType.MAX];
        int i;
        for (i = 0; i < infoTypeExists.Length; i++)
        {
            infoTypeExists[i] = false;
        }

        //find check for existing info types and count nodes
        int count = 0;
        while (checkNode != null)
        {
            for (i = 0; i < infoTypeExists.Length; i++)
            {
                if (checkNode.NodeInfo.GetValue((JointSpaceInfo.InfoType)i) != 0)
                {
                    infoTypeExists[i] = true;
                }
            }
            checkNode = checkNode.Next;
            count++;
        }

        AnimNode.AddTextLine(fs, count.ToString());

        // save every possible infotype
        for (i = 0; i < infoTypeExists.Length; i++)
        {
            JointSpaceInfo.InfoType iType = (JointSpaceInfo.InfoType)i;
            AnimNode.AddTextLine(fs, infoTypeExists[i].ToString()); //exists
            if (infoTypeExists[i])
            {
                checkNode = nodeHead;
                while (checkNode != null)
                {
                    // The frame number is repeated in every type block, and the loaders read it
                    // back each time.
                    LowObj.AddTextLineFloat(fs, checkNode.FrameNum.ToString());

                    LowObj.AddTextLineFloat(fs, checkNode.NodeInfo.GetValue(iType).ToString());
                    LowObj.AddTextLineFloat(fs, checkNode.tangentInX.GetValue(iType).ToString());
                    LowObj.AddTextLineFloat(fs, checkNode.tangentInY.GetValue(iType).ToString());
                    LowObj.AddTextLineFloat(fs, checkNode.tangentOutX.GetValue(iType).ToString());
                    LowObj.AddTextLineFloat(fs, checkNode.tangentOutY.GetValue(iType).ToString());

                    checkNode = checkNode.Next;
                }
            }
        }
    }

    /// <summary>
    /// Reads one channel block in the layout that Save writes. With a null channel every value is
    /// still read and dropped, which moves sr past the block. Otherwise count placeholder keys are
    /// added at frames 0, 1, 2 and so on; the frames differ so that AddNode makes a separate key
    /// for each one. The list is then walked in order to set the stored frames, values and
    /// tangents.
    /// </summary>
    public static void LoadSearch(AnimChannel channel, ByteArray sr, float version, ContentManager contentMan)
    {
        int count = AnimNode.ReadInt(sr);
        if (channel != null)
        {
            for (int i = 0; i < count; i++)
            {
                // The shared animChannelLoad_zeroInfo is reset before each AddNode so each
                // placeholder starts from default values. Types marked False in the file are not
                // set again below.
                JointSpaceInfo.animChannelLoad_zeroInfo.DefaultSet();
                channel.AddNode(i, JointSpaceInfo.animChannelLoad_zeroInfo, null);
            }
        }
        for (int i = 0; i < (int)JointSpaceInfo.InfoType.MAX; i++)
        {
            JointSpaceInfo.InfoType iType = (JointSpaceInfo.InfoType)i;
            bool exists = AnimNode.ReadBool(sr); //exists
            if (exists)
            {
                AnimChannelNode checkNode = null;
                if(channel != null)
                {
                    checkNode = channel.nodeHead;
                }
                // Keys are filled in list order, so the file's key order maps onto the
                // placeholders' order. Each present type writes FrameNum again from its own copy
                // of the frame.
                for (int j = 0; j < count; j++)
                {
                    float frNum = AnimNode.ReadFloat(sr); //framenumber

                    float value = AnimNode.ReadFloat(sr); //value
                    float inX = AnimNode.ReadFloat(sr); //in tan x
                    float inY = AnimNode.ReadFloat(sr); //in tan y
                    float outX = AnimNode.ReadFloat(sr); //out tan x
                    float outY = AnimNode.ReadFloat(sr); //out tan y

                    if(channel != null)
                    {
                        checkNode.FrameNum = frNum;
                        checkNode.NodeInfo.SetValue(iType, value);
                        checkNode.tangentInX.SetValue(iType, inX);
                        checkNode.tangentInY.SetValue(iType, inY);
                        checkNode.tangentOutX.SetValue(iType, outX);
                        checkNode.tangentOutY.SetValue(iType, outY);
                        checkNode = checkNode.Next;
                    }
                }
            }
        }
    }

    /// <summary>
    /// Follows the same layout and steps as LoadSearch, applied to this channel. sr must be
    /// positioned at the count line of a block that Save wrote.
    /// </summary>
    public void Load(ByteArray sr, float version, ContentManager contentMan)
    {
        int count = AnimNode.ReadInt(sr);
        for (int i = 0; i < count; i++)
        {
            JointSpaceInfo.animChannelLoad_zeroInfo.DefaultSet();
            AddNode(i, JointSpaceInfo.animChannelLoad_zeroInfo, null);
        }

        for (int i = 0; i < (int)JointSpaceInfo.InfoType.MAX; i++)
        {
            JointSpaceInfo.InfoType iType = (JointSpaceInfo.InfoType)i;
            bool exists = AnimNode.ReadBool(sr); //exists


            if (exists)
            {
                AnimChannelNode checkNode = nodeHead;
                // Walks the placeholders added above in list order and gives each one its stored
                // frame, value and tangents for this type.
                for (int j = 0; j < count; j++)
                {                    

                    checkNode.FrameNum = AnimNode.ReadFloat(sr); //framenumber
                    float value = AnimNode.ReadFloat(sr); //value
                    checkNode.NodeInfo.SetValue(iType, value);
                    float inX = AnimNode.ReadFloat(sr); //in tan x
                    checkNode.tangentInX.SetValue(iType, inX);
                    float inY = AnimNode.ReadFloat(sr); //in tan y
                    checkNode.tangentInY.SetValue(iType, inY);
                    float outX = AnimNode.ReadFloat(sr); //out tan x
                    checkNode.tangentOutX.SetValue(iType, outX);
                    float outY = AnimNode.ReadFloat(sr); //out tan y
                    checkNode.tangentOutY.SetValue(iType, outY);
                    checkNode = checkNode.Next;

                }
            }
        }
    }
}
