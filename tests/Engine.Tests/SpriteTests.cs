using System;
using System.IO;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;

/// <summary>
/// The smallest scene a game would write: a skeleton, a skin list and FindJoint over its joints.
/// </summary>
public class DrawScene : Scene
{
    public Skeleton skel;
    public string root;

    public DrawScene(LowGame game) : base(game, "scene")
    {
        root = Path.Combine(Path.GetTempPath(), "h6_" + Guid.NewGuid());
        Directory.CreateDirectory(Path.Combine(root, FileMan.TextureFolder));
        game.fileMan = new FileMan(game, root, false);
        skel = new Skeleton("skel");
        Child = skel;
    }

    /// <summary>
    /// Writes a w x h png of one colour into the textures folder and adds it to the skin list.
    /// </summary>
    public string AddSkin(string name, int w, int h, Color color)
    {
        Texture2D tex = new Texture2D(editor.GraphicsDevice, w, h);
        Color[] data = new Color[w * h];
        Array.Fill(data, color);
        tex.SetData(data);
        string path = editor.fileMan.GetFullTextureFileName(name);
        using (FileStream fs = File.Create(path))
        {
            tex.SaveAsPng(fs, w, h);
        }
        tex.Dispose();
        textureFileList.Add(new TextureFileName(name));
        return path;
    }

    public override void FindJoint(int id, ref AnimNode joint)
    {
        if (skel.JointStart != null)
        {
            AnimNode.RecursiveFindNodeById(skel.JointStart, id, ref joint);
        }
    }

    public void Pose()
    {
        skel.UpdateTree(0, 0, 0, null, 0);
    }

    /// <summary>
    /// Runs draw inside a sprite batch on a target the size of the window and reads it back.
    /// </summary>
    public static Color[] Render(LowGame game, Action draw)
    {
        GraphicsDevice gd = game.GraphicsDevice;
        int w = gd.PresentationParameters.BackBufferWidth, h = gd.PresentationParameters.BackBufferHeight;
        using (RenderTarget2D rt = new RenderTarget2D(gd, w, h))
        {
            gd.SetRenderTarget(rt);
            gd.Clear(Color.Black);
            LowGame.SpriteBatchBegin();
            draw();
            LowGame.spriteBatch.End();
            gd.SetRenderTarget(null);
            Color[] px = new Color[w * h];
            rt.GetData(px);
            if (saveTo != null)
            {
                using (FileStream fs = File.Create(saveTo)) rt.SaveAsPng(fs, w, h);
            }
            return px;
        }
    }
    public static string saveTo = null;

    /// <summary>
    /// The centre and size of the pixels brighter than black, in window pixels.
    /// </summary>
    public static Rectangle Lit(LowGame game, Color[] px, Func<Color, bool> match)
    {
        int w = game.GraphicsDevice.PresentationParameters.BackBufferWidth;
        int minX = int.MaxValue, minY = int.MaxValue, maxX = -1, maxY = -1;
        for (int i = 0; i < px.Length; i++)
        {
            if (match(px[i]))
            {
                int x = i % w, y = i / w;
                minX = Math.Min(minX, x); maxX = Math.Max(maxX, x);
                minY = Math.Min(minY, y); maxY = Math.Max(maxY, y);
            }
        }
        return maxX < 0 ? Rectangle.Empty : new Rectangle(minX, minY, maxX - minX + 1, maxY - minY + 1);
    }
}

public class SpriteTests
{
    [Fact]
    public void Explore()
    {
        GameHost.Run(game =>
        {
            if (LowGame.fonts[0] == null) game.AddFont("Font");
            DrawScene scene = new DrawScene(game);
            string red = scene.AddSkin("red", 20, 10, Color.Red);
            Joint j0 = scene.skel.AddJoint(scene, new Vector2(0, 0));
            Joint j1 = scene.skel.AddJoint(scene, new Vector2(100, 0));
            scene.Pose();
            Mesh mesh = new Mesh("mesh");
            scene.Child = mesh;
            Quad q = mesh.AddQuad(new Vector2(100, 50), game.graphics, "red", red, null, game.fileMan, game.worldMatrix, game.viewMatrix, game.projectionMatrix);
            Console.WriteLine("bb " + game.GraphicsDevice.PresentationParameters.BackBufferWidth + "x" + game.GraphicsDevice.PresentationParameters.BackBufferHeight + " gs " + Quad.graphicsSize);
            Color[] px = DrawScene.Render(game, () => mesh.Draw(game.graphics, game.camInfo));
            Console.WriteLine("unbound " + DrawScene.Lit(game, px, c => c.R > 128));
            q.Bind(j1);
            px = DrawScene.Render(game, () => mesh.Draw(game.graphics, game.camInfo));
            Console.WriteLine("bound " + DrawScene.Lit(game, px, c => c.R > 128));
            j1.Pos = new Vector2(100, 100);
            scene.Pose();
            px = DrawScene.Render(game, () => mesh.Draw(game.graphics, game.camInfo));
            Console.WriteLine("moved " + DrawScene.Lit(game, px, c => c.R > 128));
            j1.Angle = MathHelper.PiOver2;
            scene.Pose();
            px = DrawScene.Render(game, () => mesh.Draw(game.graphics, game.camInfo));
            Console.WriteLine("turned " + DrawScene.Lit(game, px, c => c.R > 128));
            j1.Scale = new Vector2(2, 2);
            scene.Pose();
            px = DrawScene.Render(game, () => mesh.Draw(game.graphics, game.camInfo));
            Console.WriteLine("scaled " + DrawScene.Lit(game, px, c => c.R > 128));
            game.camInfo.Pos = new Vector2(10, 0);
            px = DrawScene.Render(game, () => mesh.Draw(game.graphics, game.camInfo));
            Console.WriteLine("cam " + DrawScene.Lit(game, px, c => c.R > 128));
            game.camInfo.Pos = Vector2.Zero;
            mesh.GatherExtents(game.graphics);
            Console.WriteLine("extents " + mesh.Extents.min + " " + mesh.Extents.max + " r " + mesh.VertExtentRadius);
            Quad q2 = mesh.AddQuad(new Vector2(-100, -50), game.graphics, "red", red, null, game.fileMan, game.worldMatrix, game.viewMatrix, game.projectionMatrix);
            q2.Bind(j0, j1);
            scene.Pose();
            mesh.GatherExtents(game.graphics);
            Console.WriteLine("extents2 " + mesh.Extents.min + " " + mesh.Extents.max + " r " + mesh.VertExtentRadius);
            px = DrawScene.Render(game, () => mesh.Draw(game.graphics, game.camInfo));
            Console.WriteLine("two " + DrawScene.Lit(game, px, c => c.R > 128));
            string file = Path.Combine(scene.root, "mesh.art");
            using (FileStream fs = File.Create(file)) mesh.Save(fs, scene.fileVersion);
            Console.WriteLine(File.ReadAllText(file).Replace("\n", "|"));
            Mesh m2 = new Mesh("m2");
            scene.Child = m2;
            ByteArray ba = game.GetDrawNodeByteArray();
            ByteCounter.ReadByteArray(ba, new BinaryReader(File.OpenRead(file)), file);
            try { m2.Load(ba, scene.fileVersion, null, null); } catch (Exception e) { Console.WriteLine("LOAD FAIL " + e); }
            px = DrawScene.Render(game, () => m2.Draw(game.graphics, game.camInfo));
            Console.WriteLine("loaded " + DrawScene.Lit(game, px, c => c.R > 128));
            Mesh m3 = new Mesh("m3");
            scene.Child = m3;
            try { m3.Copy(mesh, game.graphics, null, game.fileMan, game.worldMatrix, game.viewMatrix, game.projectionMatrix); } catch (Exception e) { Console.WriteLine("COPY FAIL " + e); }
            Console.WriteLine("copy start " + m3.QuadStart + " next " + m3.QuadStart?.Next + " child " + m3.QuadStart?.StartChild);
            px = DrawScene.Render(game, () => m3.Draw(game.graphics, game.camInfo));
            Console.WriteLine("copied " + DrawScene.Lit(game, px, c => c.R > 128));
        });
    }
}
