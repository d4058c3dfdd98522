using System;
using SpriteSystem;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;

/// <summary>
/// Runs LowGame in MonoGame, builds a skeleton of four joints, swings it for some frames while
/// drawing it with the engine's debug lines, then exits.
/// </summary>
public class SkeletonDemo : LowGame
{
    const int frameCount = 120;
    int frame = 0;
    Scene scene;
    Skeleton skel;
    Joint[] joints = new Joint[4];

    protected override void LoadContent()
    {
        base.LoadContent();
        AddFont("Font");
        scene = new Scene(this, "scene");
        skel = new Skeleton("skel");
        scene.Child = skel;
        for (int i = 0; i < joints.Length; i++)
        {
            // AddJoint hangs a new joint under the selected one, so each joint extends the chain.
            joints[i] = skel.AddJoint(scene, i == 0 ? new Vector2(0, -150) : new Vector2(0, 90));
            if (i > 0)
            {
                joints[i - 1].Selected = false;
            }
            joints[i].Selected = true;
        }
        Console.WriteLine("built a skeleton of " + joints.Length + " joints");
    }

    protected override void Update(GameTime gameTime)
    {
        base.Update(gameTime);
        float swing = 0.6f * (float)Math.Sin(frame * 0.05);
        for (int i = 1; i < joints.Length; i++)
        {
            joints[i].Angle = swing;
        }
        skel.UpdateTree(1, 1, 16, null, 0);
        if (++frame == frameCount)
        {
            Console.WriteLine("after " + frame + " frames, swing " + swing.ToString("0.00") + " rad:");
            foreach (Joint joint in joints)
            {
                Console.WriteLine("  joint " + joint.id + " at " + joint.DrawPos);
            }
            Exit();
        }
    }

    protected override void Draw(GameTime gameTime)
    {
        GraphicsDevice.Clear(Color.Black);
        skel.DebugDraw(debugDraw, new Vector3(1, 1, 0), false, false);
        fonts[0].DrawString("frame " + frame, new Vector2(10, 10), Color.White, 0, 1, Vector2.Zero);
        base.Draw(gameTime);
    }

    static void Main()
    {
        using (SkeletonDemo demo = new SkeletonDemo())
        {
            demo.Run();
        }
    }
}
