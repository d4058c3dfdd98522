/*
 * Tests the rope simulation. Each test builds a four-joint rope on a body with Rope, advances the
 * skeleton frame by frame with Run, and checks the results with Near and Bend. The cases are a
 * rope hanging under gravity and following the body, bend limits while swinging, mirroring by
 * facing direction, folding between two anchors, resting along a start heading, and saved, loaded
 * or copied ropes that bind and move like the original.
 */
using System;
using Microsoft.Xna.Framework;
using SkelScene = SkeletonTests.SkelScene;

public class VerletTests
{
    /// <summary>
    /// Thread index passed to every UpdateTree call.
    /// </summary>
    static readonly int T = LowGame.editorThreadIndex;
    /// <summary>
    /// Frame time for each update, so 300 frames simulate 4.8 seconds.
    /// </summary>
    const float Step = 16f; // ms

    /// <summary>
    /// A body at the origin with a rope of four joints laid out to its right, 10 apart; the rope
    /// starts on the body (its start anchor) and hangs free at r3.
    /// </summary>
    static VerletNode Rope(LowGame game, out SkelScene scene, out Joint[] r, float[] gaps = null)
    {
        scene = new SkelScene(game, "rope");
        // The default gaps place the joints at x = 0, 10, 20, 30, for a total length of 30.
        gaps = gaps ?? new float[] { 10, 10, 10 };
        Joint body = SkeletonTests.Add(scene, null, Vector2.Zero, "body");
        r = new Joint[4];
        r[0] = SkeletonTests.Add(scene, body, Vector2.Zero, "r0");
        float x = 0;
        for (int i = 1; i < 4; i++)
        {
            // x accumulates the gaps, so gaps {10, 20, 5} place r1, r2 and r3 at x = 10, 30 and
            // 35.
            x += gaps[i - 1];
            r[i] = SkeletonTests.Add(scene, r[i - 1], new Vector2(x, 0), "r" + i);
        }
        // Binds r0 as the chain start with the body as its start anchor, and r3 as the free end
        // with no end anchor.
        VerletNode rope = scene.skel.AddVerletNode();
        rope.Bind(r[0], body, null, r[3], null, null);
        // Gravity points toward negative y, so a hanging rope ends below its body.
        rope.gravVec = new Vector2(0, -1000);
        return rope;
    }

    static void Run(Skeleton skel, int frames)
    {
        for (int i = 0; i < frames; i++)
        {
            // Each call advances the whole joint tree by one fixed Step.
            skel.UpdateTree(1, 0, Step, null, T);
        }
    }

    static void Near(Vector2 expected, Vector2 actual, float tolerance)
    {
        // The distance must be strictly under the tolerance, and the message reports both vectors.
        Assert.True(Vector2.Distance(expected, actual) < tolerance, "expected " + expected + " got " + actual);
    }

    /// <summary>The bend at chain point i between its two segments, 0 to pi.</summary>
    static float Bend(VerletNode rope, int i)
    {
        // a and b run from point i to its two neighbours, so i needs a point on each side.
        Vector2 a = rope.GetPointPos(i - 1) - rope.GetPointPos(i), b = rope.GetPointPos(i + 1) - rope.GetPointPos(i);
        // The clamp stops rounding from pushing the cosine past ±1, which would make Acos return
        // NaN. A straight rope gives pi and a rope folded flat back on itself gives 0.
        return (float)Math.Acos(MathHelper.Clamp(Vector2.Dot(a, b) / (a.Length() * b.Length()), -1, 1));
    }

    [Fact]
    public void ARopeHangsFromItsBodyAndSwingsAfterIt()
    {
        GameHost.Run(game =>
        {
            SkelScene scene;
            Joint[] r;
            VerletNode rope = Rope(game, out scene, out r);
            // The three segments of 10 add to 30.
            Assert.Equal(30f, rope.GetTotalLength(), 3);
            Run(scene.skel, 300);
            for (int i = 0; i < 4; i++)
            {
                // After settling, the rope hangs straight down, so joint i sits at y = -10i.
                Near(new Vector2(0, -10 * i), r[i].DrawPos, 1.5f);
            }
            // The rope's joints turn with it: they pointed right, now down.
            Assert.Equal(-MathHelper.PiOver2, r[0].drawInfo.angle, 2);

            // The body steps right: the rope goes with it and hangs under it again.
            scene.skel.JointStart.Pos = new Vector2(50, 0);
            // One frame is enough for r0 to be pinned exactly onto the moved body.
            Run(scene.skel, 1);
            Assert.Equal(new Vector2(50, 0), r[0].DrawPos);
            Run(scene.skel, 400);
            // Once settled again, the free end hangs the full 30 below the new body position.
            Near(new Vector2(50, -30), r[3].DrawPos, 1.5f);
        });
    }

    [Fact]
    public void ASwingingRopeKeepsItsSegmentLengthsAndAngleLimits()
    {
        GameHost.Run(game =>
        {
            SkelScene scene;
            Joint[] r;
            float[] gaps = { 10, 20, 5 };
            VerletNode rope = Rope(game, out scene, out r, gaps);
            // Limits the bend at r1 to between 2.0 and 2.5 radians.
            r[1].VerletAngleSign = 1;
            r[1].VerletAngleMin = 2.0f;
            r[1].VerletAngleMax = 2.5f;
            for (int frame = 0; frame < 200; frame++)
            {
                // The body sways ±30 along x with a period of about 63 frames.
                scene.skel.JointStart.Pos = new Vector2(30 * (float)Math.Sin(frame * 0.1f), 0);
                Run(scene.skel, 1);
                // The limit first engages with a jump of point 2 that the lengths take a few
                // steps to absorb.
                for (int i = 0; i < 3 && frame >= 10; i++)
                {
                    float len = Vector2.Distance(rope.GetPointPos(i), rope.GetPointPos(i + 1));
                    Assert.True(Math.Abs(len - gaps[i]) < 1f, "frame " + frame + " segment " + i + ": " + len);
                }
                // The first step after Bind skips the limits; pinning point 0 back on the body
                // after the limits can bend point 1 a little past them.
                if (frame > 0)
                {
                    // Allows 0.05 radians of slack on each side of the limits.
                    Assert.InRange(Bend(rope, 1), 1.95f, 2.55f);
                }
            }

            // Turning the bent rope to face back mirrors its points and keeps its lengths.
            float[] lengths = new float[3];
            for (int i = 0; i < 3; i++)
            {
                lengths[i] = Vector2.Distance(rope.GetPointPos(i), rope.GetPointPos(i + 1));
            }
            Vector2 point1 = rope.GetPointPos(1);
            rope.SetFacingDir(-1);
            // Checks that the mirror really moved the bent point, so the length check that follows
            // is meaningful.
            Assert.True(Vector2.Distance(point1, rope.GetPointPos(1)) > 1f);
            for (int i = 0; i < 3; i++)
            {
                Assert.Equal(lengths[i], Vector2.Distance(rope.GetPointPos(i), rope.GetPointPos(i + 1)), 2);
            }
        });
    }

    [Fact]
    public void ARopeFacingBackBetweenTwoAnchorsKeepsItsMinimumBend()
    {
        GameHost.Run(game =>
        {
            SkelScene scene;
            Joint[] r;
            VerletNode rope = Rope(game, out scene, out r);
            // The hand starts where the free end rests, 30 to the right.
            Joint hand = SkeletonTests.Add(scene, scene.skel.JointStart, new Vector2(30, 0), "hand");
            // Rebinding with the hand as end anchor pins both ends of the rope.
            rope.Bind(r[0], scene.skel.JointStart, null, r[3], hand, null);
            // With no gravity, only the anchors and the limit shape the rope.
            rope.gravVec = Vector2.Zero;
            rope.facingDirTotal = -1;
            r[1].VerletAngleSign = 1;
            r[1].VerletAngleMin = 2.0f;
            r[1].VerletAngleMax = 3.5f;
            // The hand comes back toward the body, folding the rope at point 1 down to its limit.
            for (int frame = 0; frame < 15; frame++)
            {
                // Over 15 frames the hand moves from (30, 0) to (16, 7), shortening the span the
                // rope must cover.
                hand.Pos = new Vector2(30 - frame, 0.5f * frame);
                Run(scene.skel, 1);
                Assert.True(Bend(rope, 1) > 1.95f, "frame " + frame + ": " + Bend(rope, 1));
            }
        });
    }

    [Fact]
    public void ARopeAtRestAlongItsStartHeadingStaysPut()
    {
        GameHost.Run(game =>
        {
            SkelScene scene;
            Joint[] r;
            VerletNode rope = Rope(game, out scene, out r, new float[] { 10, 30, 10 });
            rope.Bind(r[0], scene.skel.JointStart, scene.skel.JointStart, r[3], null, null);
            // Even with a long middle segment, 20 frames under gravity must leave every joint
            // within 0.01 of where it was laid out.
            rope.StartHeading = 3;
            Run(scene.skel, 20);
            Near(new Vector2(10, 0), r[1].DrawPos, 0.01f);
            Near(new Vector2(40, 0), r[2].DrawPos, 0.01f);
            Near(new Vector2(50, 0), r[3].DrawPos, 0.01f);
        });
    }

    [Fact]
    public void ASavedLoadedOrCopiedRopeIsBoundAndSwingsLikeTheOriginal()
    {
        GameHost.Run(game =>
        {
            SkelScene scene;
            Joint[] r;
            VerletNode rope = Rope(game, out scene, out r, new float[] { 10, 20, 5 });
            r[1].VerletAngleSign = 1;
            r[1].VerletAngleMin = 2.0f;
            r[1].VerletAngleMax = 2.5f;
            // Non-default damping and a sideways gravity make the later comparison depend on these
            // values being carried over.
            rope.damping = 0.6f;
            rope.gravVec = new Vector2(-300, -700);

            // Skeleton data is written before verlet data, and the loads below read it back in
            // that same order.
            ByteArray data = SkeletonTests.SaveAndRead(game.GetSkelByteArray(), fs =>
            {
                scene.skel.Save(fs, scene.fileVersion);
                scene.skel.SaveVerlet(fs, scene.fileVersion);
            });
            SkelScene loaded = new SkelScene(game, "loaded");
            loaded.skel.Load(data, scene.fileVersion, null, null);
            loaded.skel.LoadVerlet(data, scene.fileVersion, null);
            SkelScene copy = new SkelScene(game, "copy");
            // Joints are copied before the verlet nodes, matching the load order.
            copy.skel.CopySkel(scene.skel, T);
            copy.skel.CopyVerlet(scene.skel);

            foreach (SkelScene other in new[] { loaded, copy })
            {
                VerletNode o = other.skel.VerletNodes;
                // Exactly one node was restored.
                Assert.Null(o.Next);
                // The bindings must point to this skeleton's own joints, looked up by id.
                Assert.Same(other.skel.GetJoint(r[0].id), o.BindJoint);
                Assert.Same(other.skel.GetJoint(r[3].id), o.BindJointTwo);
                Assert.Same(other.skel.JointStart, o.StartJointAnchor);
                // The interior joint r2 must refer back to its chain.
                Assert.Same(o, other.skel.GetJoint(r[2].id).VerletChain);
                Assert.Equal(2.5f, other.skel.GetJoint(r[1].id).VerletAngleMax);
            }
            // All three skeletons start from the same state and run the same 60 frames.
            foreach (SkelScene s in new[] { scene, loaded, copy })
            {
                Run(s.skel, 60);
            }
            foreach (SkelScene other in new[] { loaded, copy })
            {
                for (int i = 0; i < 4; i++)
                {
                    // A 0.01 tolerance means the loaded and copied ropes follow essentially the
                    // same path as the original.
                    Near(r[i].DrawPos, other.skel.GetJoint(r[i].id).DrawPos, 0.01f);
                }
            }
        });
    }
}
