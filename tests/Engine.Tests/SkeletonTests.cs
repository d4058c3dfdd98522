/*
 * Tests that build skeletons the way the editor does, by selecting a parent, adding a joint and
 * posing the tree. They then check joint order, posing under turned and stretched parents, lookups
 * by id and by position, copying, renumbered names, and a save and load round trip through a temp
 * file and one of the game's ByteArrays. SkelScene joins a skeleton to a scene, and Add and
 * SaveAndRead hold the steps the tests share. Every body runs on the game thread through
 * GameHost.Run.
 */
using System;
using System.IO;
using Microsoft.Xna.Framework;

public class SkeletonTests
{
    /// <summary>
    /// The smallest scene a game gives its skeleton: the skeleton hangs under it, and it finds
    /// joints by id (the verlet load and copy look joints up through it).
    /// </summary>
    public class SkelScene : Scene
    {
        public Skeleton skel;

        public SkelScene(LowGame game, string name) : base(game, name)
        {
            // The skeleton takes the scene's name plus "Skel"; for "hero" that is "heroSkel",
            // which the copy test then renumbers.
            skel = new Skeleton(name + "Skel");
            Child = skel;
        }

        public override void FindJoint(int id, ref AnimNode joint)
        {
            // A skeleton with no joints has no JointStart, so the joint passed in is left
            // unchanged.
            if (skel.JointStart != null)
            {
                AnimNode.RecursiveFindNodeById(skel.JointStart, id, ref joint);
            }
        }
    }

    /// <summary>
    /// Writes with save into a file, then reads it back the way a game does: through
    /// ByteCounter.ReadByteArray into one of the game's ByteArrays.
    /// </summary>
    public static ByteArray SaveAndRead(ByteArray into, Action<FileStream> save)
    {
        // A GUID in the name keeps each temp file apart from the others.
        string path = Path.Combine(Path.GetTempPath(), "skel_" + Guid.NewGuid() + ".txt");
        using (FileStream fs = File.Create(path))
        {
            save(fs);
        }
        ByteCounter.ReadByteArray(into, new BinaryReader(File.OpenRead(path)), path);
        File.Delete(path);
        return into;
    }

    /// <summary>
    /// Adds a joint at a world position under parent, as the editor does: select the parent,
    /// AddJoint, unselect, pose the tree.
    /// </summary>
    public static Joint Add(SkelScene scene, Joint parent, Vector2 worldPos, string name)
    {
        if (parent != null)
        {
            // AddJoint places the new joint under the selected joint, so the parent is selected
            // first and unselected afterwards; a parent left selected would take later adds too.
            parent.ToggleSelect();
        }
        Joint joint = scene.skel.AddJoint(scene, worldPos);
        if (parent != null)
        {
            parent.ToggleSelect();
        }
        joint.nodeBox.Text = name;
        // Posing the tree here makes DrawPos valid for the checks that follow.
        scene.skel.UpdateTreeEditor(0f, 0f, LowGame.editorThreadIndex);
        return joint;
    }

    static void Near(Vector2 expected, Vector2 actual)
    {
        // Allows for float error in poses built from angles and scales.
        Assert.True(Vector2.Distance(expected, actual) < 0.01f, "expected " + expected + " got " + actual);
    }

    [Fact]
    public void EditorBuildsPosesFindsCopiesAndReloadsASkeleton()
    {
        GameHost.Run(game =>
        {
            SkelScene scene = new SkelScene(game, "hero");
            Skeleton skel = scene.skel;
            Joint root = Add(scene, null, new Vector2(0, 0), "root");
            Joint arm = Add(scene, root, new Vector2(10, 0), "arm");
            Joint hand = Add(scene, arm, new Vector2(20, 0), "hand");
            Joint leg = Add(scene, root, new Vector2(0, -10), "leg");
            Assert.Same(root, skel.JointStart);
            Assert.Same(arm, root.StartChild);
            // A second child goes after the first as its Next, so the arm stays the root's
            // StartChild.
            Assert.Same(leg, arm.Next);
            Assert.Same(hand, arm.StartChild);
            Near(new Vector2(20, 0), hand.DrawPos);

            // Turning the root a quarter turn swings the arm and hand round it.
            root.Angle = MathHelper.PiOver2;
            // The hand sits 20 along the x axis from the root; a quarter turn about the root takes
            // it to (0, 20).
            skel.UpdateTree(1f, 1f, 0f, null, LowGame.editorThreadIndex);
            Near(new Vector2(0, 20), hand.DrawPos);
            Assert.Same(hand, skel.GetJoint(hand.id));
            // (1, 19) is about 1.4 from the hand and farther from every other joint.
            Assert.Same(hand, skel.GetClosestJoint(new Vector2(1, 19)));

            // Reparent the hand under the leg: it keeps its place in the world.
            hand.SetToWorldSpace();
            hand.Delete();
            hand.Undelete();
            // Setting Child places the hand under the leg; after posing, its DrawPos is still the
            // world point (0, 20).
            leg.Child = hand;
            skel.UpdateTreeEditor(0f, 0f, LowGame.editorThreadIndex);
            Assert.Same(hand, leg.StartChild);
            Assert.Null(arm.StartChild);
            Near(new Vector2(0, 20), hand.DrawPos);

            SkelScene copyScene = new SkelScene(game, "copy");
            // The copy keeps the joint ids but builds new joints, so the same id finds a different
            // object with the same pose.
            copyScene.skel.CopySkel(skel, LowGame.editorThreadIndex);
            Joint copyHand = copyScene.skel.GetJoint(hand.id);
            Assert.NotSame(hand, copyHand);
            Near(hand.DrawPos, copyHand.DrawPos);
            // SetStringNumber adds __2 to a name with no number and adds one to an existing
            // number: heroSkel becomes heroSkel__2, and heroSkel__2 becomes heroSkel__3.
            copyScene.skel.nodeBox.Text = NodeNumber.SetStringNumber(skel.nodeBox.Text);
            Assert.Equal("heroSkel__2", copyScene.skel.nodeBox.Text);
            Assert.Equal("heroSkel__3", NodeNumber.SetStringNumber(copyScene.skel.nodeBox.Text));

            // Saves and loads with the same fileVersion.
            ByteArray data = SaveAndRead(game.GetSkelByteArray(), fs => skel.Save(fs, scene.fileVersion));
            SkelScene loadScene = new SkelScene(game, "loaded");
            loadScene.skel.Load(data, scene.fileVersion, null, null);
            Joint loadedHand = loadScene.skel.GetJoint(hand.id);
            Assert.Equal("hand", loadedHand.nodeBox.Text);
            // The loaded parent is the leg, so the reparenting was saved.
            Assert.Equal(leg.id, loadedHand.Parent.id);
            Near(hand.DrawPos, loadedHand.DrawPos);
        });
    }

    [Fact]
    public void AJointAddedUnderATurnedStretchedParentStaysWhereItWasPlaced()
    {
        GameHost.Run(game =>
        {
            SkelScene scene = new SkelScene(game, "s");
            Joint root = Add(scene, null, new Vector2(5, 5), "root");
            root.Angle = 0.6f;
            root.Scale = new Vector2(2f, 0.5f);
            // Posed before the child is added, so the child is placed against the turned and
            // stretched root.
            scene.skel.UpdateTreeEditor(0f, 0f, LowGame.editorThreadIndex);
            Joint child = Add(scene, root, new Vector2(12, 9), "child");
            // The child's DrawPos is still the world point where it was placed.
            Near(new Vector2(12, 9), child.DrawPos);

            // Its world pose taken through the root's pose gives its local pose, and back again.
            Vector2 local = child.Pos;
            child.SetToWorldSpace();
            // Taking away the root's pose gives back the child's local pose, with scale (1, 1);
            // adding it again gives the world point and the root's scale (2, 0.5).
            child.SubInfo(root.drawInfo);
            Near(local, child.Pos);
            Near(Vector2.One, child.Scale);
            child.AddInfo(root.drawInfo);
            Near(new Vector2(12, 9), child.Pos);
            Near(new Vector2(2f, 0.5f), child.Scale);
        });
    }

    [Fact]
    public void SaveAndLoadKeepNamesIdsBranchesAndPose()
    {
        GameHost.Run(game =>
        {
            SkelScene scene = new SkelScene(game, "s");
            Joint root = Add(scene, null, new Vector2(0, 0), "root");
            Joint a = Add(scene, root, new Vector2(10, 0), "a");
            Joint b = Add(scene, root, new Vector2(-10, 0), "b");
            Joint a1 = Add(scene, a, new Vector2(20, 0), "a1");
            Joint a2 = Add(scene, a, new Vector2(20, 5), "a2");
            Joint b1 = Add(scene, b, new Vector2(-20, 0), "b1");
            Joint b11 = Add(scene, b1, new Vector2(-30, 0.00001f), "b11");
            b1.Angle = -0.75f;
            // Each field here is changed from its default, so a field lost in the save would show
            // up in the checks below.
            b1.Scale = new Vector2(1.5f, -1f);
            b1.Tint = new Vector3(0.25f, 0.5f, 0.75f);
            b1.Alpha = 0.5f;
            a2.DrawOn = false;
            scene.skel.UpdateTreeEditor(0f, 0f, LowGame.editorThreadIndex);
            Joint[] joints = { root, a, b, a1, a2, b1, b11 };

            ByteArray data = SaveAndRead(game.GetSkelByteArray(), fs => scene.skel.Save(fs, scene.fileVersion));
            SkelScene loaded = new SkelScene(game, "l");
            loaded.skel.Load(data, scene.fileVersion, null, null);

            foreach (Joint j in joints)
            {
                Joint l = loaded.skel.GetJoint(j.id);
                Assert.Equal(j.nodeBox.Text, l.nodeBox.Text);
                // A joint whose parent is not a Joint, here the root, compares as -1.
                Assert.Equal(j.Parent is Joint ? ((Joint)j.Parent).id : -1, l.Parent is Joint ? ((Joint)l.Parent).id : -1);
                Assert.Equal(j.Next == null ? -1 : j.Next.id, l.Next == null ? -1 : l.Next.id);
                Assert.Equal(j.DrawOn, l.DrawOn);
                // Angles are compared to four decimal places.
                Assert.Equal(j.Angle, l.Angle, 4);
                Near(j.Pos, l.Pos);
                Near(j.Scale, l.Scale);
                Assert.Equal(j.Tint, l.Tint);
                Assert.Equal(j.Alpha, l.Alpha);
                Near(j.DrawPos, l.DrawPos);
            }
            // Joints added after the load get ids past the loaded ones.
            Joint fresh = loaded.skel.AddJoint(loaded, Vector2.Zero);
            Assert.True(fresh.id > b11.id);
        });
    }

    [Fact]
    public void CopySkelCopiesEveryBranchAndLookupsFailOrReachFarJoints()
    {
        GameHost.Run(game =>
        {
            SkelScene scene = new SkelScene(game, "s");
            // Every joint sits near x = 3000. From (0, 0) the nearest is b21 at (2970, 5), about
            // 2970 away, so the closest-joint search finds a joint far from the point.
            Joint root = Add(scene, null, new Vector2(3000, 0), "root");
            Joint a = Add(scene, root, new Vector2(3010, 0), "a");
            Joint b = Add(scene, root, new Vector2(2990, 0), "b");
            Joint c = Add(scene, root, new Vector2(3000, 10), "c");
            Joint a1 = Add(scene, a, new Vector2(3020, 0), "a1");
            Joint b1 = Add(scene, b, new Vector2(2980, 0), "b1");
            Joint b2 = Add(scene, b, new Vector2(2980, 5), "b2");
            Joint b21 = Add(scene, b2, new Vector2(2970, 5), "b21");

            SkelScene copy = new SkelScene(game, "c");
            copy.skel.CopySkel(scene.skel, LowGame.editorThreadIndex);
            foreach (Joint j in new[] { root, a, b, c, a1, b1, b2, b21 })
            {
                Joint cj = copy.skel.GetJoint(j.id);
                Assert.Equal(j.Parent is Joint ? ((Joint)j.Parent).id : -1, cj.Parent is Joint ? ((Joint)cj.Parent).id : -1);
                Near(j.DrawPos, cj.DrawPos);
            }

            // An id that matches no joint throws instead of returning null.
            Assert.ThrowsAny<Exception>(() => scene.skel.GetJoint(999));
            Assert.Same(b21, scene.skel.GetClosestJoint(new Vector2(0, 0)));
        });
    }
}
