/*
 * Keeps one keyframe of an animation channel as a node in a doubly linked list, whose first node
 * is the owning AnimChannel's NodeHead. Each node holds a frame number, a joint-space value and
 * four joint-space tangents. Insert, append and delete keep the Next/Prev links and the head
 * consistent, and InsertNode needs Parent set first.
 */
using Microsoft.Xna.Framework;
using EHelp;

namespace Low
{
    public class AnimChannelNode
    {
        /// <summary>
        /// Shared by all nodes: each constructor copies the current value into debugId and then
        /// increments it, so ids run 0, 1, 2 in creation order.
        /// </summary>
        private static int debugIdSeed = 0;

        protected JointSpaceInfo nodeInfo;
        public JointSpaceInfo tangentInX;
        public JointSpaceInfo tangentInY;
        public JointSpaceInfo tangentOutX;
        public JointSpaceInfo tangentOutY;
        protected float frameNum;

        public int debugId = 0;
        public bool tangentsUpdatted = false;
        protected AnimChannelNode next = null;
        protected AnimChannelNode prev = null;
        protected AnimChannel parent = null;

        public AnimChannelNode Next
        {
            get
            {
                return next;
            }
            set
            {
                next = value;
            }
        }

        public AnimChannelNode Prev
        {
            get
            {
                return prev;
            }
            set
            {
                prev = value;
            }
        }

        public AnimChannel Parent
        {
            get
            {
                return parent;
            }
            set
            {
                parent = value;
            }
        }

        public JointSpaceInfo NodeInfo
        {
            get
            {
                return nodeInfo;
            }
            set
            {
                nodeInfo = value;
            }
        }

        public float FrameNum
        {
            get
            {
                return frameNum;
            }
            set
            {
                frameNum = value;
            }
        }

        public AnimChannelNode(float newFrameNum)
        {
            frameNum = newFrameNum;
            // The value keeps the JointSpaceInfo defaults, while each of the four tangents below
            // has its scale set to zero.
            nodeInfo = new JointSpaceInfo((Joint)null);
            tangentInX = new JointSpaceInfo((Joint)null);
            tangentInX.scale = Vector2.Zero;
            tangentInY = new JointSpaceInfo((Joint)null);
            tangentInY.scale = Vector2.Zero;
            tangentOutX = new JointSpaceInfo((Joint)null);
            tangentOutX.scale = Vector2.Zero;
            tangentOutY = new JointSpaceInfo((Joint)null);
            tangentOutY.scale = Vector2.Zero;
            debugId = debugIdSeed;
            debugIdSeed++;
        }

        /// <summary>
        /// Links newNode directly before this node and gives it this node's parent. If this node is
        /// the channel head, newNode becomes the head; otherwise the previous node, if any, now
        /// points forward to newNode.
        /// </summary>
        public void InsertNode(AnimChannelNode newNode)
        {
            if (parent.NodeHead == this)
            {
                parent.NodeHead = newNode;
                Prev = newNode;
                newNode.Next = this;
                newNode.Parent = Parent;
            }
            else
            {
                if (prev != null)
                {
                    prev.Next = newNode;
                }
                newNode.Prev = Prev;
                newNode.Next = this;
                Prev = newNode;
                newNode.Parent = Parent;
            }
        }

        /// <summary>
        /// Overwrites Next, so any node that followed this one drops out of the chain; call it on
        /// the tail.
        /// </summary>
        public void AddNodeEnd(AnimChannelNode newNode)
        {
            Next = newNode;
            newNode.Prev = this;
            newNode.Parent = Parent;
        }

        public void Delete()
        {
            // Removing the head moves NodeHead to the following node, which is null when the
            // channel empties. Any other node is bypassed by its predecessor.
            if (parent != null && parent.NodeHead == this)
            {
                parent.NodeHead = next;
            }
            else if (prev != null)
            {
                prev.next = next;
            }
            if (next != null)
            {
                next.prev = prev;
            }
            // With all links and the parent cleared, a second Delete leaves the list unchanged.
            prev = null;
            next = null;
            parent = null;
        }

        public void Copy(ref AnimChannelNode destNode)
        {
            // Only the joint-space value is copied; destNode keeps its frame number, tangents and
            // links.
            destNode.NodeInfo.Set(NodeInfo);
        }
    }
}
