/*
 * Exercises keyframed animation clips end to end. Each test builds a two-joint reference pose and
 * creates clips whose channel lists mirror its joint tree. It writes keys into the list for a
 * joint, then either samples that list directly or connects a zeroed copy of the pose to the
 * channels and reads joint draw positions after UpdateTree. Moving or turning the root is checked
 * through where the arm, 10 to its right, ends up. Together the tests pin down sampling and
 * looping rules, tangent recomputation, trimming and renumbering, rebuilding from older channels,
 * cross-fading, layering and a save/load round trip.
 */
using System;
using Microsoft.Xna.Framework;
using SkelScene = SkeletonTests.SkelScene;

public class ClipTests
{
    /// <summary>
    /// Every CopySkel and UpdateTree call in these tests passes this editor thread index.
    /// </summary>
    static readonly int T = LowGame.editorThreadIndex;

    /// <summary>
    /// Builds a key with only x position and angle set. The angle is given in degrees, while the
    /// assertions read drawInfo.angle in radians (30 is checked as ToRadians(30)).
    /// </summary>
    static JointSpaceInfo Key(float x, float angleDeg = 0f)
    {
        JointSpaceInfo info = new JointSpaceInfo((Joint)null);
        info.pos.X = x;
        info.SetValue(JointSpaceInfo.InfoType.ANGLE, angleDeg);
        return info;
    }

    /// <summary>
    /// Searches the whole channel tree of the clip for the list whose joint id matches, starting
    /// from null.
    /// </summary>
    static AnimChannelList ListOf(AnimClip clip, Joint joint)
    {
        AnimChannelList list = null;
        AnimChannelList.RecursiveFindByJointId(clip.ChannelList, joint.id, ref list);
        return list;
    }

    /// <summary>
    /// Samples the x position of a list at a frame and fails the test if GetInfo reports no value
    /// there, as it does before the first key.
    /// </summary>
    static float X(AnimChannelList list, float frame)
    {
        JointSpaceInfo info = new JointSpaceInfo((Joint)null);
        Assert.True(list.GetInfo(frame, ref info), "no info at " + frame);
        return info.pos.X;
    }

    /// <summary>
    /// BuildTree lays out one channel list per joint of the pose; when original is given, lists for
    /// joints it already covers keep their keys, as the test with the added hand shows.
    /// </summary>
    static AnimClip Clip(Skeleton refPose, int start, int end, bool looping, AnimChannelList original = null)
    {
        AnimClip clip = new AnimClip(0);
        clip.FrameStart = start;
        clip.FrameEnd = end;
        clip.Looping = looping;
        clip.BuildTree(refPose, original);
        return clip;
    }

    /// <summary>A reference pose: root at the origin, arm 10 to its right.</summary>
    static SkelScene RefPose(LowGame game, out Joint root, out Joint arm)
    {
        SkelScene scene = new SkelScene(game, "ref");
        root = SkeletonTests.Add(scene, null, Vector2.Zero, "root");
        arm = SkeletonTests.Add(scene, root, new Vector2(10, 0), "arm");
        return scene;
    }

    /// <summary>The skeleton a game plays clips on: a copy of the reference pose, zeroed.</summary>
    static Skeleton Player(LowGame game, Skeleton refPose)
    {
        SkelScene scene = new SkelScene(game, "player");
        scene.skel.CopySkel(refPose, T);
        scene.skel.CopyZeroSkel();
        return scene.skel;
    }

    static void Near(Vector2 expected, Vector2 actual)
    {
        // Positions are compared within a distance of 0.01 to absorb float error from rotation.
        Assert.True(Vector2.Distance(expected, actual) < 0.01f, "expected " + expected + " got " + actual);
    }

    [Fact]
    public void EditorKeysAClipAndTheGamePlaysItOnASkeleton()
    {
        GameHost.Run(game =>
        {
            Joint root, arm;
            Skeleton refPose = RefPose(game, out root, out arm).skel;
            AnimClip clip = Clip(refPose, 1, 21, true);
            // The root turns from 0 degrees at frame 1 to 90 at frame 11, so the arm, 10 along the
            // root's x axis, should sit at (0,10) at frame 11.
            ListOf(clip, root).AddNewInfo(1, Key(0, 0));
            ListOf(clip, root).AddNewInfo(11, Key(0, 90));
            ListOf(clip, root).CalcTangents(11);

            Skeleton player = Player(game, refPose);
            player.ConnectToRefChannels(refPose, clip.ChannelList);
            player.UpdateTree(11, 0, 0, null, T);
            Near(new Vector2(0, 10), player.GetJoint(arm.id).DrawPos);
            // Frame 6 is halfway between the keys; the ease gives 3(0.25) - 2(0.125) = 0.5 there,
            // so the angle is 45 degrees, PiOver4.
            player.UpdateTree(6, 0, 0, null, T);
            Assert.Equal(MathHelper.PiOver4, player.GetJoint(arm.id).drawInfo.angle, 3);
            // Frame 21 is FrameEnd of a looping clip, where the wrap reaches the first key again,
            // so the arm is back at (10,0).
            player.UpdateTree(21, 0, 0, null, T);
            Near(new Vector2(10, 0), player.GetJoint(arm.id).DrawPos);
        });
    }

    [Fact]
    public void SamplingEasesBetweenKeysHoldsOrWrapsPastTheLastAndHasNothingBeforeTheFirst()
    {
        GameHost.Run(game =>
        {
            Joint root, arm;
            Skeleton refPose = RefPose(game, out root, out arm).skel;
            AnimClip once = Clip(refPose, 1, 21, false);
            AnimClip loop = Clip(refPose, 1, 21, true);
            foreach (AnimClip clip in new[] { once, loop })
            {
                // Keys are added out of order, 11 before 1, and are still sampled in frame order.
                ListOf(clip, root).AddNewInfo(11, Key(10));
                ListOf(clip, root).AddNewInfo(1, Key(0));
            }
            AnimChannelList a = ListOf(once, root), b = ListOf(loop, root);
            // Keys without tangents are flat: a quarter of the way is 3t^2 - 2t^3 = 0.15625.
            Assert.Equal(1.5625f, X(a, 3.5f), 3);
            Assert.Equal(10f, X(a, 11), 3);
            // Past the last key a non-looping clip holds its value, so frame 16 still reads 10.
            Assert.Equal(10f, X(a, 16), 3);
            // A looping clip runs from the last key back to the first, reached at FrameEnd.
            Assert.Equal(5f, X(b, 16), 3);
            Assert.Equal(0f, X(b, 21), 3);
            // The key passed in starts at x -1; before the first key GetInfo returns false and
            // leaves it untouched.
            JointSpaceInfo info = Key(-1);
            Assert.False(a.GetInfo(0.5f, ref info));
            Assert.Equal(-1f, info.pos.X);
        });
    }

    [Fact]
    public void CalcTangentsAfterAnEditMatchesTangentsMadeFromScratch()
    {
        GameHost.Run(game =>
        {
            Joint root, arm;
            Skeleton refPose = RefPose(game, out root, out arm).skel;
            // Change the middle key of a plain clip, or the last key of a looping one (the first
            // key's tangent wraps round to it).
            foreach (bool looping in new[] { false, true })
            {
                AnimChannelList edited = ListOf(Clip(refPose, 1, 30, looping), root);
                AnimChannelList fresh = ListOf(Clip(refPose, 1, 30, looping), root);
                int[] frames = { 1, 10, 20 };
                // Edited starts with 0, 10, 0 at frames 1, 10, 20, while fresh gets the final
                // values at once: 0, 50, 0 plain or 0, 10, 30 looping. Only frame 10 (plain) or
                // frame 20 (looping) differs.
                float[] after = looping ? new float[] { 0, 10, 30 } : new float[] { 0, 50, 0 };
                int changed = looping ? 20 : 10;
                for (int i = 0; i < 3; i++)
                {
                    edited.AddNewInfo(frames[i], Key(i == 1 ? 10 : 0));
                    fresh.AddNewInfo(frames[i], Key(after[i]));
                }
                edited.CalcTangents(1);
                fresh.CalcTangents(1);
                if (looping)
                {
                    // The end keys' neighbours wrap one loop (29 frames) away: 20 - 29 before
                    // frame 1, and 1 + 29 after frame 20.
                    Assert.Equal(9.5f, fresh.ChannelHead.NodeHead.tangentOutX.pos.X, 3);
                    Assert.Equal(10f, fresh.ChannelHead.NodeTail.tangentInX.pos.X, 3);
                }
                // Only the changed key is rewritten, and tangents are recalculated from that frame
                // alone.
                edited.AddNewInfo(changed, Key(after[Array.IndexOf(frames, changed)]));
                edited.CalcTangents(changed);
                // Samples on both sides of every key, and at 25 past the last key, must match the
                // list built from scratch.
                foreach (float f in new[] { 3f, 7f, 13f, 17f, 25f })
                {
                    Assert.Equal(X(fresh, f), X(edited, f), 3);
                }
            }
        });
    }

    [Fact]
    public void TrimNormalizeAndCopyAKeyKeepTheRightKeys()
    {
        GameHost.Run(game =>
        {
            Joint root, arm;
            Skeleton refPose = RefPose(game, out root, out arm).skel;
            AnimClip clip = Clip(refPose, 5, 8, false);
            AnimChannelList list = ListOf(clip, root);
            foreach (int f in new[] { 1, 2, 5, 8, 12 })
            {
                list.AddNewInfo(f, Key(f));
            }
            // Keys at 1, 2 and 12 lie outside 5 to 8 and are dropped; 5 and 8 remain.
            clip.TrimFrames(5, 8);
            Assert.False(list.FrameExists(1) || list.FrameExists(2) || list.FrameExists(12));
            // Renumbering shifts everything back by 4 so the start is frame 1: keys 5 and 8 become
            // 1 and 4 and keep x 5 and 8.
            clip.NormalizeFrameBounds();
            Assert.Equal(1, clip.FrameStart);
            Assert.Equal(4, clip.FrameEnd);
            Assert.Equal(5f, X(list, 1), 3);
            Assert.Equal(8f, X(list, 4), 3);
            // From the last key, 4, the next keyframe reported is the first, 1.
            Assert.Equal(1f, list.GetAdjacentKeyframe(4, AnimChannel.DIRECTION.NEXT));

            // Copy the key at 1 to frame 3, then change the key at 1: the copy keeps its pose.
            AnimChannelNode copy = new AnimChannelNode(3);
            // CopyFrame fills the node made for frame 3 with the pose of the key at 1 (x 5), and
            // AddNode then inserts it into the list.
            Assert.True(list.CopyFrame(1, ref copy));
            list.AddNode(copy);
            list.AddNewInfo(1, Key(77));
            JointSpaceInfo info = Key(0);
            Assert.True(list.GetKeyframeInfo(3, ref info));
            Assert.Equal(5f, info.pos.X);
        });
    }

    [Fact]
    public void AClipBuiltFromAnotherClipsChannelsKeepsTheirKeysAndPlaysByItsOwnLoop()
    {
        GameHost.Run(game =>
        {
            Joint root, arm;
            SkelScene refScene = RefPose(game, out root, out arm);
            AnimClip once = Clip(refScene.skel, 1, 21, false);
            ListOf(once, root).AddNewInfo(1, Key(0));
            ListOf(once, root).AddNewInfo(11, Key(10));
            // The reference pose grows a joint; the new clip has a list for it and the old keys.
            Joint hand = SkeletonTests.Add(refScene, arm, new Vector2(20, 0), "hand");
            // once.ChannelList is passed as the original, so the looping clip inherits keys 1 and
            // 11 and also gains a list for the new hand.
            AnimClip loop = Clip(refScene.skel, 1, 21, true, once.ChannelList);
            Assert.NotNull(ListOf(loop, hand));
            Assert.Equal(10f, X(ListOf(loop, root), 11), 3);
            // Frame 16 reads 5, not the 10 the non-looping source holds, because this clip wraps
            // from key 11 toward the first key's 0 at FrameEnd 21.
            Assert.Equal(5f, X(ListOf(loop, root), 16), 3);
        });
    }

    [Fact]
    public void ACrossFadeMovesFromThePreviousClipToTheNewOneOverTheBlendTime()
    {
        GameHost.Run(game =>
        {
            Joint root, arm;
            Skeleton refPose = RefPose(game, out root, out arm).skel;
            AnimClip walk = Clip(refPose, 1, 11, false);
            ListOf(walk, root).AddNewInfo(1, Key(0));
            ListOf(walk, root).AddNewInfo(11, Key(40));
            AnimClip run = Clip(refPose, 1, 11, false);
            ListOf(run, root).AddNewInfo(1, Key(100));
            Skeleton player = Player(game, refPose);
            Joint pRoot = player.JointStart;
            player.ConnectToRefChannels(refPose, walk.ChannelList);
            // Run is connected last and is the clip the blend ends on; walk, connected first,
            // supplies the starting 40.
            player.ConnectToRefChannels(refPose, run.ChannelList);

            // The previous clip is held at the frame it was left on (11: x 40).
            AnimBlend blend = new AnimBlend();
            // The expected values fit a linear fade over 200 time units from the previous clip
            // held at frame 11.
            blend.Setup(200, 11);
            float[] expected = { 40, 55, 100 };
            // Steps accumulate to 0, 50 and 200 elapsed, fractions 0, 0.25 and 1, giving 40, then
            // 40 + 0.25 × (100 - 40) = 55, then 100.
            float[] steps = { 0, 50, 150 };
            for (int i = 0; i < 3; i++)
            {
                Assert.True(blend.Update(steps[i]));
                player.UpdateTree(1, 0, 0, blend, T);
                Assert.Equal(expected[i], pRoot.DrawPos.X, 3);
            }
            // With the blend time used up, Update returns false; after SetFinished only the new
            // clip's 100 is drawn.
            Assert.False(blend.Update(10));
            blend.SetFinished();
            player.UpdateTree(1, 0, 0, blend, T);
            Assert.Equal(100f, pRoot.DrawPos.X, 3);
        });
    }

    [Fact]
    public void ALayeredClipDrivesTheJointsItKeysAtItsOwnFrame()
    {
        GameHost.Run(game =>
        {
            Joint root, arm;
            Skeleton refPose = RefPose(game, out root, out arm).skel;
            AnimClip body = Clip(refPose, 1, 11, false);
            ListOf(body, root).AddNewInfo(1, Key(5));
            ListOf(body, arm).AddNewInfo(1, Key(0, 30));
            AnimClip wave = Clip(refPose, 1, 11, false);
            ListOf(wave, arm).AddNewInfo(1, Key(0, 0));
            ListOf(wave, arm).AddNewInfo(11, Key(0, 90));
            Skeleton player = Player(game, refPose);
            player.ConnectToRefChannels(refPose, body.ChannelList);
            player.ConnectLayeredToRefChannels(refPose, wave.ChannelList);
            // The second frame argument, 11, is where the layered clip is sampled while the base
            // clip stays at frame 1. The root keeps x 5 from body, and the arm takes wave's 90
            // degrees over body's 30.
            player.UpdateTree(1, 11, 0, null, T);
            Assert.Equal(5f, player.JointStart.DrawPos.X, 3);
            Assert.Equal(MathHelper.PiOver2, player.GetJoint(arm.id).drawInfo.angle, 3);
            // Disconnecting the layer returns the arm to the base clip's 30 degrees.
            player.DisconnectLayeredToRefChannels(refPose);
            player.UpdateTree(1, 11, 0, null, T);
            Assert.Equal(MathHelper.ToRadians(30), player.GetJoint(arm.id).drawInfo.angle, 3);
        });
    }

    [Fact]
    public void ASavedClipLoadsBackWithItsKeysTangentsAndBounds()
    {
        GameHost.Run(game =>
        {
            Joint root, arm;
            Skeleton refPose = RefPose(game, out root, out arm).skel;
            AnimClip clip = Clip(refPose, 1, 31, true);
            clip.GameplayName = "wave";
            // This middle key sets every compared channel (angle 45, y scale 150, alpha 0.25), so
            // the round trip checks each of them.
            JointSpaceInfo k = Key(-2.5f, 45);
            k.SetValue(JointSpaceInfo.InfoType.SCALEY, 150);
            k.alpha = 0.25f;
            ListOf(clip, arm).AddNewInfo(1, Key(0));
            ListOf(clip, arm).AddNewInfo(9, k);
            ListOf(clip, arm).AddNewInfo(20, Key(3, -30));
            ListOf(clip, arm).CalcTangents(1);
            Skeleton player = Player(game, refPose);
            player.ConnectToRefChannels(refPose, clip.ChannelList);

            // Save is given the player the clip is connected to; the written bytes are read back
            // through the game's animation buffer.
            ByteArray data = SkeletonTests.SaveAndRead(game.GetAnimByteArray(), fs => clip.Save(fs, player));
            // Loaded starts with bounds 0 to 0 and no loop, so Looping true and FrameEnd 31 below
            // can only come from LoadHeader.
            AnimClip loaded = Clip(refPose, 0, 0, false);
            Skeleton player2 = Player(game, refPose);
            player2.ConnectToRefChannels(refPose, loaded.ChannelList);
            // The header is read first, then the keys; loaded's lists are already connected to
            // player2 before either call.
            loaded.LoadHeader(data);
            loaded.Load(data, player2, null);

            Assert.Equal("wave", loaded.GameplayName);
            Assert.True(loaded.Looping);
            Assert.Equal(31, loaded.FrameEnd);
            // The root never got keys, so its loaded list has no channel at all.
            Assert.Null(ListOf(loaded, root).ChannelHead);
            // Frames between keys, and 27 in the loop's wrap past the last key, compare sampled
            // values, which also depend on the saved tangents.
            foreach (float f in new[] { 1f, 5f, 9f, 14f, 20f, 27f })
            {
                JointSpaceInfo a = Key(0), b = Key(0);
                ListOf(clip, arm).GetInfo(f, ref a);
                ListOf(loaded, arm).GetInfo(f, ref b);
                Near(a.pos, b.pos);
                Near(a.scale, b.scale);
                Assert.Equal(a.angle, b.angle, 4);
                Assert.Equal(a.alpha, b.alpha, 4);
            }
        });
    }
}
