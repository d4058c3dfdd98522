/*
 * Drives CamInfo through game-like frames and checks where it ends up. Each frame is PrepView,
 * then ConsiderForView for each target, then PostUpdate with a 16 ms FrameTime, and locks are set
 * between PrepView and PostUpdate. The tests check four things: that the camera follows a joint
 * and that quads and text land where it puts them, how view locks and zoom limits behave, that
 * shakes fade out, and that the saved position and zoom load back.
 */
using System;
using System.IO;
using Microsoft.Xna.Framework;

public class CameraTests
{
    /// <summary>
    /// One game frame of the camera: a new view, the points to frame, then the settle.
    /// </summary>
    static void Frame(CamInfo cam, FrameTime time, params Vector2[] targets)
    {
        // PrepView comes first; the last test in the view checks shows that it clears any lock
        // from the frame before.
        cam.PrepView();
        foreach (Vector2 t in targets)
        {
            cam.ConsiderForView(t, true);
        }
        cam.PostUpdate(time);
    }

    static FrameTime Time()
    {
        FrameTime time = new FrameTime();
        // 16 ms a frame; the shake test's shrinking limit of 0.1 × 16 per frame depends on this
        // value.
        time.milliseconds = 16;
        return time;
    }

    [Fact]
    public void CameraFollowsItsTargetAndDrawsSpritesAndLabelsWhereItPutsThem()
    {
        GameHost.Run(game =>
        {
            DrawScene scene = new DrawScene(game, new Vector2(150, -100));
            scene.AddSkin("red", 20, 10, Color.Red);
            Mesh mesh = scene.Add(new Mesh("mesh"));
            // Bound to j1, so the red quad moves with the joint the camera follows.
            scene.AddQuad(mesh, new Vector2(250, 0), "red").Bind(scene.j1);
            if (LowGame.fonts[0] == null)
            {
                game.AddFont("Font");
            }
            TextGroup text = scene.Add(new TextGroup("text"));
            text.AddTextNode(new Vector2(250, 100)).MainText = "IIII";
            text.TextStart.Bind(scene.j1);
            // Drawn with a fresh CamInfo, which gives the label's size before the camera zooms it;
            // that size bounds the check at the end of this test.
            Rectangle label = DrawScene.Box(game, DrawScene.Render(game, () => text.Draw(game.graphics, new CamInfo())), DrawScene.Lit);

            CamInfo cam = new CamInfo();
            FrameTime time = Time();
            for (int i = 0; i < 100; i++)
            {
                // A hundred frames let the camera settle on the joint.
                Frame(cam, time, scene.j1.DrawPos);
            }
            // Framed 200 screen pixels above the target, at the game's base zoom.
            Assert.Equal(CamInfo.gameZoomBase, cam.Zoom);
            // With p drawn at (p + Pos) × Zoom, this Pos puts the joint yOffsetStandard pixels
            // below the centre, so the offset is divided by Zoom to turn it into level units.
            Assert.True(Vector2.Distance(-scene.j1.DrawPos - new Vector2(0, CamInfo.yOffsetStandard / cam.Zoom), cam.Pos) < 0.01f, "pos " + cam.Pos);

            Color[] px = DrawScene.Render(game, () => { mesh.Draw(game.graphics, cam); text.Draw(game.graphics, cam); });
            Rectangle quad = DrawScene.Box(game, px, DrawScene.Red);
            DrawScene.AssertAt(game, quad, new Vector2(250, 0), cam, 30, 15);
            // Color.Red has no green, so this picks only the text's pixels.
            Rectangle zoomed = DrawScene.Box(game, px, c => c.G > 100);
            DrawScene.AssertAt(game, zoomed, new Vector2(250, 100), cam, 1.5f * label.Width, 1.5f * label.Height, 3);
            // ScreenPos takes the drawn point, from the window centre with +Y up, back to the level.
            Vector2 centre = new Vector2(quad.Center.X - 400, 240 - quad.Center.Y);
            Assert.True(Vector2.Distance(new Vector2(250, 0), cam.ScreenPos(centre)) <= 1, "level " + cam.ScreenPos(centre));
        });
    }

    [Fact]
    public void ViewFramesTheMiddleOfItsTargetsAndLocksHoldItForOneFrame()
    {
        CamInfo cam = new CamInfo();
        FrameTime time = Time();
        // Sets no vertical offset, so the view's y is just the middle of the targets.
        cam.SetYOffset(0);
        // x runs from 0 to 100 and y from -30 to 30, so the middle is (50, 0); ViewPos holds it
        // negated.
        Frame(cam, time, new Vector2(0, 0), new Vector2(90, 30), new Vector2(100, -30));
        // The middle of the box round the points, not their mean (63.3, 0).
        Assert.Equal(new Vector2(-50, 0), cam.ViewPos);

        cam.PrepView();
        cam.LockView(new Vector2(-40, 20));
        cam.ConsiderForView(new Vector2(500, 500), true);
        cam.PostUpdate(time);
        // The lock wins in the same frame, even though a far target was considered.
        Assert.Equal(new Vector2(40, -20), cam.Pos);

        for (int i = 0; i < 100; i++)
        {
            cam.PrepView();
            // Only x is locked, so y still follows the target at 500 and after 100 frames settles
            // at -500.
            cam.LockViewX(7);
            cam.ConsiderForView(new Vector2(500, 500), true);
            cam.SetYOffset(0);
            cam.PostUpdate(time);
        }
        Assert.Equal(-7f, cam.Pos.X);
        Assert.Equal(-500, cam.Pos.Y, 1);

        // PrepView drops the lock: the camera goes after the target again.
        Frame(cam, time, new Vector2(500, 500));
        // With the lock gone, x heads towards -500 and so passes -7.
        Assert.True(cam.Pos.X < -7, "pos " + cam.Pos);
    }

    [Fact]
    public void ZoomSettlesWithinItsLimitsAndHoldsWhilePaused()
    {
        CamInfo cam = new CamInfo();
        FrameTime time = Time();
        Frame(cam, time, Vector2.Zero);
        Assert.Equal(CamInfo.gameZoomBase, cam.Zoom);

        // Asked below the level's minimum: stepped down no faster than lerpSpeedStatic a frame.
        cam.LockGameZoom(0.1f);
        float last = cam.Zoom;
        for (int i = 0; i < 300; i++)
        {
            Frame(cam, time, Vector2.Zero);
            // The 1e-5 allows for float rounding in the step.
            Assert.True(last - cam.Zoom <= CamInfo.lerpSpeedStatic + 1e-5f, "step " + (last - cam.Zoom));
            last = cam.Zoom;
        }
        // The zoom stops at the level's minimum, not at the 0.1 asked for.
        Assert.Equal(CamInfo.singlePlayerZoomMin, cam.Zoom, 3);

        // With a lower floor, the 0.1 lock can be reached.
        cam.ForceZoomMin(0.0001f);
        for (int i = 0; i < 300; i++)
        {
            Frame(cam, time, Vector2.Zero);
        }
        Assert.Equal(0.1f, cam.Zoom, 3);

        // While paused, neither a new zoom lock nor a far target changes zoom or position.
        time.Pause();
        Vector2 pos = cam.Pos;
        cam.LockGameZoom(2f);
        Frame(cam, time, new Vector2(300, 300));
        Assert.Equal(0.1f, cam.Zoom, 3);
        Assert.Equal(pos, cam.Pos);
    }

    [Fact]
    public void LockedGameZoomHoldsUntilUnlockedThenZoomHeadsToTheFramesZoomBase()
    {
        CamInfo cam = new CamInfo();
        FrameTime time = Time();
        cam.LockGameZoom(0.6f);
        for (int i = 0; i < 300; i++)
        {
            Frame(cam, time, Vector2.Zero);
        }
        Assert.Equal(0.6f, cam.Zoom, 3);
        cam.UnlockGameZoom();
        for (int i = 0; i < 300; i++)
        {
            // The base is set again every frame; once the calls stop, zoom goes back to
            // gameZoomBase.
            cam.SetZoomBase(1.0f);
            Frame(cam, time, Vector2.Zero);
        }
        Assert.Equal(1.0f, cam.Zoom, 3);
        for (int i = 0; i < 300; i++)
        {
            Frame(cam, time, Vector2.Zero);
        }
        Assert.Equal(CamInfo.gameZoomBase, cam.Zoom, 3);
    }

    [Fact]
    public void ShakeStaysWithinItsShrinkingDistanceAndEndsWhereTheViewIs()
    {
        CamInfo cam = new CamInfo();
        FrameTime time = Time();
        cam.PrepView();
        cam.LockView(new Vector2(-40, 20));
        cam.PostUpdate(time);

        cam.ShakeStart(Vector2.UnitX, 1f, 20f, 200f);
        // The assertions below show no y movement from this second shake.
        cam.ShakeStart(Vector2.UnitY, 5f, 10f, 1000f);
        float limit = 20f;
        bool moved = false;
        for (int i = 0; i < 13; i++)
        {
            cam.PrepView();
            cam.LockView(new Vector2(-40, 20));
            cam.PostUpdate(time);
            // The limit falls 1.6 a frame from 20: by the 13th frame it is 20 − 20.8 = −0.8,
            // clamped to 0, so the shake must have ended.
            limit -= 0.1f * 16;
            Vector2 shake = cam.Pos - new Vector2(40, -20);
            Assert.Equal(0f, shake.Y);
            Assert.True(shake.Length() <= Math.Max(limit, 0) + 1e-3f, "frame " + i + " shake " + shake);
            moved |= shake != Vector2.Zero;
        }
        Assert.True(moved);
        // Once the shake ends, Pos is exactly the locked view again.
        Assert.False(cam.isShaking);
        Assert.Equal(new Vector2(40, -20), cam.Pos);
    }

    [Fact]
    public void SavedCameraLoadsItsPositionAndZoomOrIsSkipped()
    {
        // A Guid in the name keeps test runs from sharing a file.
        string file = Path.Combine(Path.GetTempPath(), "low_cam_" + Guid.NewGuid());
        CamInfo cam = new CamInfo();
        cam.Pos = new Vector2(-123.5f, 45.25f);
        cam.Zoom = 0.75f;
        CamInfo other = new CamInfo();
        other.Pos = new Vector2(8, 9);
        other.Zoom = 2;
        using (FileStream fs = File.Create(file))
        {
            cam.Save(fs);
            // Both records go one after the other into the same file.
            other.Save(fs);
        }
        ByteArray ba = new ByteArray(1 << 16);
        ByteCounter.ReadByteArray(ba, new BinaryReader(File.OpenRead(file)), file);
        File.Delete(file);

        CamInfo skipped = new CamInfo();
        // With false, the first record is read past but not applied, so the defaults stay and the
        // next Load reads the second camera.
        skipped.Load(ba, false);
        Assert.Equal(Vector2.Zero, skipped.Pos);
        Assert.Equal(1f, skipped.Zoom);
        skipped.Load(ba, true);
        Assert.Equal(new Vector2(8, 9), skipped.Pos);
        Assert.Equal(2f, skipped.Zoom);

        // Rewinding the index reads the first record again.
        ba.arrayIndex = 0;
        CamInfo loaded = new CamInfo();
        loaded.Load(ba, true);
        Assert.Equal(cam.Pos, loaded.Pos);
        Assert.Equal(cam.Zoom, loaded.Zoom);
    }
}
