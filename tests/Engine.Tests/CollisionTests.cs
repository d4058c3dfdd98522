/*
 * Checks collision shapes held in a group: rectangles, circles and lines tested against segments,
 * rectangles and circles, either free or bound to one or two skeleton joints. A small scene
 * supplies a posed two-joint skeleton and resolves joints by id. Shapes are added through the
 * group and walked through its linked list, and a helper runs a segment over every shape passing a
 * hit-flag mask, with one CollHit left holding the nearest hit. Tests pose the joints, run a game
 * frame, then check hit results, inside and outside flags, extents, flag edits, and that save,
 * load and copy keep shapes and bindings.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Xna.Framework;

public class CollisionTests
{
    /// <summary>
    /// The smallest caller's scene: it finds joints in its one skeleton.
    /// </summary>
    class CollScene : Scene
    {
        public Skeleton skel;
        public CollScene(LowGame game) : base(game, "scene") { }
        /// <summary>
        /// Looks up a joint by id by searching the skeleton tree from its first joint; the loading
        /// test expects loaded shapes to end up bound to the very joint objects a and b.
        /// </summary>
        public override void FindJoint(int id, ref AnimNode joint)
        {
            AnimNode.RecursiveFindNodeById(skel.JointStart, id, ref joint);
        }
    }

    /// <summary>
    /// A scene with a skeleton posed with joint a at (100,0) and its child b at (300,0), then an
    /// empty collision group.
    /// </summary>
    static CollScene MakeScene(LowGame game, out Joint a, out Joint b, out CollGroup group)
    {
        CollScene scene = new CollScene(game);
        scene.skel = new Skeleton("skel");
        scene.Child = scene.skel;
        a = scene.skel.AddJoint(scene, new Vector2(100, 0));
        scene.skel.UpdateTreeEditor(0, 0, 0);
        // b is added at world (300,0); as a's child it sits 200 along a's x axis, the offset the
        // quarter-turn test rotates to (100,200).
        b = scene.skel.AddJoint(scene, new Vector2(300, 0));
        scene.skel.UpdateTreeEditor(0, 0, 0);
        group = new CollGroup("coll");
        scene.Child = group;
        return scene;
    }

    /// <summary>
    /// A shape from AddColl; its half size is 50 times scale (a line runs from pos along it).
    /// </summary>
    static CollNode Shape(CollGroup group, Vector2 pos, CollNode.Style style, Vector2 scale)
    {
        // AddColl keeps shapes in the order added, so Shapes(group)[0] is the first one created,
        // which the nearest-hit test relies on.
        CollNode n = group.AddColl(pos);
        n.CollStyle = style;
        n.Scale = scale;
        return n;
    }

    static void Near(Vector2 expected, Vector2 actual)
    {
        Assert.True(Vector2.Distance(expected, actual) < 0.001f, "expected " + expected + ", got " + actual);
    }

    static List<CollNode> Shapes(CollGroup group)
    {
        List<CollNode> list = new List<CollNode>();
        // Follows the linked list from CollStart through Next, so shapes linked in with
        // SetNextDirect are included in list order.
        for (CollNode n = group.CollStart; n != null; n = (CollNode)n.Next)
        {
            list.Add(n);
        }
        return list;
    }

    /// <summary>
    /// A segment against every shape carrying a flag of mask, as a game walks a group.
    /// </summary>
    static CollHit LineThrough(CollGroup group, Vector2 start, Vector2 end, int mask)
    {
        // One CollHit collects results across all shapes; the nearest-hit test shows it ends with
        // the closest hit whatever order the shapes are tested in.
        CollHit hit = new CollHit();
        foreach (CollNode n in Shapes(group))
        {
            // A shape is skipped unless at least one of its hit flags is in mask.
            if ((n.HitFlags & mask) != 0)
            {
                n.LineColl(start, end, true, hit);
            }
        }
        return hit;
    }

    [Fact]
    public void GroupOfShapesOnAPosedSkeletonAnswersLineRectAndCircleTests()
    {
        GameHost.Run(game =>
        {
            MakeScene(game, out Joint a, out Joint b, out CollGroup group);
            // Scale 0.2 gives half size 10: the rectangle spans x 90 to 110 and the circle x 290
            // to 310, while the line at scale 0.8 runs 40 from (150,-20) to (150,20).
            CollNode rect = Shape(group, new Vector2(100, 0), CollNode.Style.RECTANGLE, new Vector2(0.2f, 0.2f));
            CollNode circle = Shape(group, new Vector2(300, 0), CollNode.Style.CIRCLE, new Vector2(0.2f, 0.2f));
            CollNode line = Shape(group, new Vector2(150, -20), CollNode.Style.LINE, new Vector2(0, 0.8f));
            rect.Bind(a);
            circle.Bind(b);
            line.Bind(a, b);
            // Setting ENV, adding HERO and then removing ENV leaves only HERO on the shapes, so a
            // HERO mask hits and an ENV mask misses.
            group.OverrideHitFlags((int)CollNode.HitFlagsEnum.ENV);
            group.AddHitFlags((int)CollNode.HitFlagsEnum.HERO);
            group.RemoveHitFlags((int)CollNode.HitFlagsEnum.ENV);
            rect.HitMaterial = CollNode.HitMaterialEnum.METAL;
            // One game frame is run after binding and before any shape is tested.
            GameHost.Frames(game, 1);

            CollHit hit = LineThrough(group, new Vector2(0, 0), new Vector2(400, 0), CollNode.ALL_HERO);
            Assert.True(hit.hit);
            Assert.Same(rect, hit.collNode);
            Assert.Equal(CollNode.HitMaterialEnum.METAL, hit.collNode.HitMaterial);
            // The segment enters the rectangle at x 90, t = 90 / 400; the line at 150 and the
            // circle at 290 lie farther along and do not replace it.
            Assert.Equal(90f / 400, hit.t, 4);
            Near(new Vector2(90, 0), hit.pos);
            Assert.False(LineThrough(group, new Vector2(0, 0), new Vector2(400, 0), CollNode.ALL_ENV).hit);

            hit = new CollHit();
            // A box of half size 5 at (305,0) overlaps the circle, which reaches to 310.
            Assert.True(circle.RectColl(new Vector2(305, 0), new Vector2(5, 5), 0, false, hit, 0));
            Assert.Same(circle, hit.collNode);
            hit = new CollHit();
            // The line lies at x 150, so a circle at 153 of radius 5 reaches it.
            Assert.True(line.CircleColl(new Vector2(153, 0), 5, false, hit));
            Assert.Same(line, hit.collNode);

            CollExtents extents = new CollExtents();
            foreach (CollNode n in Shapes(group))
            {
                n.GatherExtents(extents, 0);
            }
            // Extents merge over all shapes: x runs from the rectangle's 90 to the circle's 310,
            // and y from the line's -20 to 20.
            Near(new Vector2(90, -20), extents.min);
            Near(new Vector2(310, 20), extents.max);
        });
    }

    [Fact]
    public void EachShapeStyleIsHitAndMissedByLineRectAndCircle()
    {
        GameHost.Run(game =>
        {
            CollGroup group = new CollGroup("coll");
            // All three shapes sit around the origin at half size 10: the rectangle turned 0.3
            // radians, a circle of radius 10, and the line from (-10,-10) to (10,10).
            CollNode rect = Shape(group, Vector2.Zero, CollNode.Style.RECTANGLE, new Vector2(0.2f, 0.2f));
            rect.Angle = 0.3f;
            CollNode circle = Shape(group, Vector2.Zero, CollNode.Style.CIRCLE, new Vector2(0.2f, 0.2f));
            CollNode line = Shape(group, new Vector2(-10, -10), CollNode.Style.LINE, new Vector2(0.4f, 0.4f));
            foreach (CollNode n in new[] { rect, circle, line })
            {
                string s = n.CollStyle.ToString();
                CollHit hit = new CollHit();
                // The x axis from -50 to 50 crosses each shape; the segment at y 30 passes beyond
                // the turned rectangle's half diagonal of about 14.1 and beyond the line's top at
                // 10.
                Assert.True(n.LineColl(new Vector2(-50, 0), new Vector2(50, 0), true, hit), s);
                Assert.True(hit.hit && hit.collNode == n, s);
                Assert.False(n.LineColl(new Vector2(-50, 30), new Vector2(50, 30), true, hit = new CollHit()), s);
                Assert.False(hit.hit, s);
                // A box of half size 5 at (6,0) reaches in to x 1; at (40,0), even turned by 0.2,
                // it stays beyond x 34.
                Assert.True(n.RectColl(new Vector2(6, 0), new Vector2(5, 5), 0, true, hit = new CollHit(), 0), s);
                Assert.True(hit.hit && hit.collNode == n, s);
                Assert.False(n.RectColl(new Vector2(40, 0), new Vector2(5, 5), 0.2f, true, hit = new CollHit(), 0), s);
                Assert.False(hit.hit, s);
                // A circle of radius 5 at (6,0) reaches x 1; at (40,0) it starts at 35.
                Assert.True(n.CircleColl(new Vector2(6, 0), 5, true, hit = new CollHit()), s);
                Assert.True(hit.hit && hit.collNode == n, s);
                Assert.False(n.CircleColl(new Vector2(40, 0), 5, true, hit = new CollHit()), s);
                Assert.False(hit.hit, s);
            }
        });
    }

    [Fact]
    public void NearestHitIsKeptOverSeveralShapesInAnyOrder()
    {
        GameHost.Run(game =>
        {
            CollGroup group = new CollGroup("coll");
            // Along y 0 from x 0: a line at 20 (y -10 to 10), a line at 40, a circle spanning 55
            // to 65 and a rectangle spanning 75 to 85. The line at 20 is added first.
            Shape(group, new Vector2(20, -10), CollNode.Style.LINE, new Vector2(0, 0.4f));
            Shape(group, new Vector2(80, 0), CollNode.Style.RECTANGLE, new Vector2(0.1f, 0.1f));
            Shape(group, new Vector2(60, 0), CollNode.Style.CIRCLE, new Vector2(0.1f, 0.1f));
            Shape(group, new Vector2(40, -10), CollNode.Style.LINE, new Vector2(0, 0.4f));
            group.OverrideHitFlags(CollNode.ALL_HIT_FLAGS);
            CollHit hit = LineThrough(group, new Vector2(0, 0), new Vector2(100, 0), CollNode.ALL_HIT_FLAGS);
            Assert.Same(Shapes(group)[0], hit.collNode);
            // The hit is at t = 20 / 100, and the normal (-1,0) points back toward the segment's
            // start.
            Assert.Equal(0.2f, hit.t, 4);
            Assert.Equal(new Vector2(20, 0), hit.pos);
            Assert.Equal(new Vector2(-1, 0), hit.normal);

            // Coming the other way the rectangle is nearest; shapes tested after it hit farther.
            hit = LineThrough(group, new Vector2(100, 0), new Vector2(0, 0), CollNode.ALL_HIT_FLAGS);
            Assert.Same(Shapes(group)[1], hit.collNode);
            // From 100 the rectangle's face at 85 is 15 along, so t is 0.15; the first-tested line
            // at 20 (t 0.8) is replaced by it.
            Assert.Equal(0.15f, hit.t, 4);
            Near(new Vector2(85, 0), hit.pos);
        });
    }

    [Fact]
    public void InsideAndOutsideFlagsTellWhichShapeHoldsTheOther()
    {
        GameHost.Run(game =>
        {
            CollGroup group = new CollGroup("coll");
            CollNode rect = Shape(group, Vector2.Zero, CollNode.Style.RECTANGLE, new Vector2(0.2f, 0.2f));
            CollNode circle = Shape(group, new Vector2(100, 0), CollNode.Style.CIRCLE, new Vector2(0.2f, 0.2f));

            // A segment wholly inside the rectangle hits at its start; one leaving it hits where
            // it leaves.
            CollHit hit = new CollHit();
            Assert.True(rect.LineColl(new Vector2(-5, 0), new Vector2(5, 0), true, hit));
            Assert.True(hit.startInside && hit.allInside);
            Assert.Equal(0, hit.t);
            Assert.Equal(new Vector2(-5, 0), hit.pos);
            Assert.True(rect.LineColl(new Vector2(0, 0), new Vector2(20, 0), true, hit = new CollHit()));
            Assert.True(hit.startInside);
            Assert.False(hit.allInside);
            // The rectangle's half size is 10, so its right edge is at x 10.
            Near(new Vector2(10, 0), hit.pos);

            // A circle inside the shape's circle, and one holding it.
            Assert.True(circle.CircleColl(new Vector2(102, 0), 3, true, hit = new CollHit()));
            Assert.True(hit.allInside && !hit.allOutside);
            Assert.True(circle.CircleColl(new Vector2(102, 0), 30, true, hit = new CollHit()));
            Assert.True(hit.allOutside && !hit.allInside);

            // A rectangle inside the circle (half diagonal 5 < radius 10), and one holding it.
            Assert.True(circle.RectColl(new Vector2(100, 0), new Vector2(3, 4), 0, true, hit = new CollHit(), 0));
            Assert.True(hit.allInside && !hit.allOutside);
            // Half sizes 30 by 40 around the centre cover the whole radius-10 circle.
            Assert.True(circle.RectColl(new Vector2(100, 0), new Vector2(30, 40), 0, true, hit = new CollHit(), 0));
            Assert.True(hit.allOutside && !hit.allInside);
        });
    }

    [Fact]
    public void ShapesFollowOneOrTwoJointsAndMirroredJoints()
    {
        GameHost.Run(game =>
        {
            CollScene scene = MakeScene(game, out Joint a, out Joint b, out CollGroup group);
            // The rectangle is offset 20 along a's x axis; the circle sits halfway from a to b and
            // 10 to the side.
            CollNode rect = Shape(group, new Vector2(120, 0), CollNode.Style.RECTANGLE, new Vector2(0.1f, 0.1f));
            CollNode circle = Shape(group, new Vector2(200, 10), CollNode.Style.CIRCLE, new Vector2(0.1f, 0.1f));
            rect.Bind(a);
            circle.Bind(a, b);
            CollHit hit = new CollHit();
            // Before any change the shapes are where they were placed.
            Assert.True(rect.CircleColl(new Vector2(120, 0), 1, false, hit));
            Assert.True(circle.CircleColl(new Vector2(200, 10), 1, false, hit));

            // A quarter turn of a carries the offsets round it: b goes to (100,200).
            a.Angle = MathHelp.C_HALFPI;
            scene.skel.UpdateTreeEditor(0, 0, 0);
            GameHost.Frames(game, 1);
            Assert.False(rect.CircleColl(new Vector2(120, 0), 1, false, hit = new CollHit()));
            // The rectangle's offset (20,0) turns to (0,20), giving (100,20).
            Assert.True(rect.CircleColl(new Vector2(100, 20), 1, false, hit));
            Assert.False(circle.CircleColl(new Vector2(200, 10), 1, false, hit = new CollHit()));
            // Halfway between a (100,0) and the turned b, pushed 10 to the turned side, is
            // (90,100).
            Assert.True(circle.CircleColl(new Vector2(90, 100), 1, false, hit));

            // A joint mirrored on both axes (a half turn) puts the rectangle at (80,0) with
            // negative half sizes; it must still be hit, axis-aligned or turned.
            a.Angle = 0;
            a.Scale = new Vector2(-1, -1);
            scene.skel.UpdateTreeEditor(0, 0, 0);
            GameHost.Frames(game, 1);
            Assert.True(rect.RectColl(new Vector2(80, 0), new Vector2(2, 2), 0, false, hit = new CollHit(), 0));
            Assert.True(rect.RectColl(new Vector2(80, 0), new Vector2(2, 2), 0.5f, false, hit = new CollHit(), 0));
            // The old spot at (120,0) must now miss.
            Assert.False(rect.RectColl(new Vector2(120, 0), new Vector2(2, 2), 0, false, hit = new CollHit(), 0));
            Assert.True(rect.LineColl(new Vector2(80, -20), new Vector2(80, 20), false, hit = new CollHit()));

            // Bound while a is flipped or scaled, shapes stay as drawn: a turned rectangle on a
            // and b, one on a alone, and an older one-joint shape of half size 50.
            foreach (Vector2 flip in new[] { new Vector2(-1, 1), new Vector2(-1, -1), new Vector2(2, 2) })
            {
                a.Scale = flip;
                scene.skel.UpdateTreeEditor(0, 0, 0);
                // These shapes are created and bound after a is flipped or scaled; Pos, Angle and
                // HalfSize must read back as set, not changed by a's scale.
                CollNode two = Shape(group, new Vector2(150, 30), CollNode.Style.RECTANGLE, Vector2.One);
                CollNode one = Shape(group, new Vector2(60, 20), CollNode.Style.RECTANGLE, Vector2.One);
                // Made directly rather than through AddColl, so it is not part of the group.
                CollNode old = new CollOneJoint(new Vector2(60, 20), "old");
                two.Angle = one.Angle = 0.3f;
                two.Bind(a, b);
                one.Bind(a);
                old.Bind(a);
                Near(new Vector2(150, 30), two.Pos);
                Assert.Equal(0.3f, two.Angle, 4);
                Assert.Equal(0.3f, one.Angle, 4);
                Near(new Vector2(50, 50), old.HalfSize);
            }
        });
    }

    [Fact]
    public void CachedRectangleCornersAreNotReusedAfterTheShapeMoves()
    {
        GameHost.Run(game =>
        {
            CollScene scene = MakeScene(game, out Joint a, out Joint b, out CollGroup group);
            // After binding and one frame the rectangle sits at a, spanning x 90 to 110 on y 0.
            CollNode rect = Shape(group, new Vector2(100, 0), CollNode.Style.RECTANGLE, new Vector2(0.2f, 0.2f));
            rect.Bind(a);
            GameHost.Frames(game, 1);
            Assert.True(rect.LineColl(new Vector2(0, 0), new Vector2(200, 0), false, new CollHit()));

            // Moving a to (100,200) must move the tested corners with it. The old segment misses,
            // the one at y 200 hits, and a circle at 212 of radius 5 reaches the top edge at 210.
            a.Pos = new Vector2(100, 200);
            scene.skel.UpdateTreeEditor(0, 0, 0);
            GameHost.Frames(game, 1);
            Assert.False(rect.LineColl(new Vector2(0, 0), new Vector2(200, 0), false, new CollHit()));
            Assert.True(rect.LineColl(new Vector2(0, 200), new Vector2(200, 200), false, new CollHit()));
            Assert.True(rect.CircleColl(new Vector2(100, 212), 5, false, new CollHit()));
        });
    }

    [Fact]
    public void SaveLoadAndCopyKeepEveryShapeItsSettingsAndJoints()
    {
        // A unique temporary file per run, deleted once the game run returns.
        string path = Path.Combine(Path.GetTempPath(), "coll_" + Guid.NewGuid() + ".txt");
        GameHost.Run(game =>
        {
            CollScene scene = MakeScene(game, out Joint a, out Joint b, out CollGroup group);
            CollNode rect = Shape(group, new Vector2(120, 0), CollNode.Style.RECTANGLE, new Vector2(0.1f, 0.1f));
            CollNode circle = Shape(group, new Vector2(200, 10), CollNode.Style.CIRCLE, new Vector2(0.1f, 0.1f));
            // An unbound line from (-50,-50), 25 long along x, ending at (-25,-50).
            CollNode line = Shape(group, new Vector2(-50, -50), CollNode.Style.LINE, new Vector2(0.5f, 0));
            CollNode old = new CollOneJoint(new Vector2(120, 0), "old");
            // SetNextDirect links the one-joint shape after the line, making it the group's fourth
            // shape without AddColl.
            line.SetNextDirect(old);
            old.Bind(a);
            rect.Bind(a);
            circle.Bind(a, b);
            rect.HitFlags = CollNode.ALL_ENV;
            circle.HitFlags = CollNode.ALL_HERO;
            line.HitMaterial = CollNode.HitMaterialEnum.WATER;
            using (FileStream fs = File.Create(path))
            {
                // Saved with scale 1.0, matching the 1.0 passed to Load.
                group.Save(fs, 1.0f);
            }

            CollGroup loaded = new CollGroup("loaded");
            // Loaded is placed under the scene before Load; its shapes must end up bound to a and
            // b, which FindJoint returns by id.
            scene.Child = loaded;
            // A buffer of 1 << 16 = 65536 bytes receives the file.
            ByteArray bytes = new ByteArray(1 << 16);
            ByteCounter.ReadByteArray(bytes, new BinaryReader(File.OpenRead(path)), path);
            loaded.Load(bytes, 1.0f, null, game.Content);
            CollGroup copy = new CollGroup("copy");
            scene.Child = copy;
            // The copy is checked the same way as the loaded group, so it must carry bindings as
            // well as shapes.
            copy.Copy(loaded);

            // Turning a moves every bound shape in the loaded group and its copy alike.
            a.Angle = MathHelp.C_HALFPI;
            scene.skel.UpdateTreeEditor(0, 0, 0);
            GameHost.Frames(game, 1);
            foreach (CollGroup g in new[] { loaded, copy })
            {
                List<CollNode> shapes = Shapes(g);
                Assert.Equal(4, shapes.Count);
                // The one-joint shape loads back fourth and reports RECTANGLE style.
                Assert.Equal(new[] { CollNode.Style.RECTANGLE, CollNode.Style.CIRCLE, CollNode.Style.LINE, CollNode.Style.RECTANGLE },
                    shapes.ConvertAll(n => n.CollStyle));
                Assert.Equal(CollNode.ALL_ENV, shapes[0].HitFlags);
                Assert.Equal(CollNode.ALL_HERO, shapes[1].HitFlags);
                Assert.Equal(CollNode.HitMaterialEnum.WATER, shapes[2].HitMaterial);
                Assert.Same(a, shapes[0].BindJoint);
                Assert.Same(b, shapes[1].BindJointTwo);
                Assert.Same(a, shapes[3].BindJoint);
                // After the quarter turn the rectangle of half size 5 is at (100,20) and is
                // crossed along y 20, and the circle is at (90,100). The unbound line stays on y
                // -50 and is crossed at x -40.
                Assert.True(shapes[0].LineColl(new Vector2(90, 20), new Vector2(110, 20), false, new CollHit()));
                Assert.True(shapes[1].CircleColl(new Vector2(90, 100), 1, false, new CollHit()));
                Assert.True(shapes[2].LineColl(new Vector2(-40, -60), new Vector2(-40, -40), false, new CollHit()));
            }
        });
        // Removed only after the run and its assertions finish.
        File.Delete(path);
    }
}
