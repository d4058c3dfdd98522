using System;
using System.IO;
using System.Linq;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;

/// <summary>
/// The smallest scene a game would write: a skeleton of two joints (j1 100 to the right of its
/// parent j0 at origin), a skin list of pngs in its own folder, and FindJoint over the joints.
/// Also the drawing and file helpers the sprite, text and camera tests share.
/// </summary>
public class DrawScene : Scene
{
    public Skeleton skel;
    public Joint j0, j1;
    public string root;

    public DrawScene(LowGame game, Vector2 origin) : base(game, "scene")
    {
        root = Path.Combine(Path.GetTempPath(), "scene_" + Guid.NewGuid());
        Directory.CreateDirectory(Path.Combine(root, FileMan.TextureFolder));
        game.fileMan = new FileMan(game, root, false);
        skel = new Skeleton("skel");
        Child = skel;
        j0 = skel.AddJoint(this, origin);
        j1 = skel.AddJoint(this, new Vector2(100, 0));
        Pose();
    }

    /// <summary>
    /// Writes a w x h png of one colour into the textures folder and adds it to the skin list.
    /// </summary>
    public string AddSkin(string name, int w, int h, Color color)
    {
        using (Texture2D tex = new Texture2D(editor.GraphicsDevice, w, h))
        {
            tex.SetData(Enumerable.Repeat(color, w * h).ToArray());
            using (FileStream fs = File.Create(editor.fileMan.GetFullTextureFileName(name)))
            {
                tex.SaveAsPng(fs, w, h);
            }
        }
        textureFileList.Add(new TextureFileName(name));
        return editor.fileMan.GetFullTextureFileName(name);
    }

    public T Add<T>(T node) where T : AnimNode
    {
        Child = node;
        return node;
    }

    public Quad AddQuad(Mesh mesh, Vector2 pos, string skin)
    {
        LowGame g = editor;
        return mesh.AddQuad(pos, g.graphics, skin, g.fileMan.GetFullTextureFileName(skin), null, g.fileMan, g.worldMatrix, g.viewMatrix, g.projectionMatrix);
    }

    public override void FindJoint(int id, ref AnimNode joint)
    {
        AnimNode.RecursiveFindNodeById(skel.JointStart, id, ref joint);
    }

    public void Pose()
    {
        skel.UpdateTree(0, 0, 0, null, 0);
    }

    /// <summary>
    /// Saves node to a file and reads it back into the game's draw node buffer, as a game loads.
    /// </summary>
    public ByteArray SaveAndRead(AnimNode node, Func<string, string> edit = null)
    {
        string file = Path.Combine(root, "node" + Guid.NewGuid() + ".art");
        using (FileStream fs = File.Create(file))
        {
            node.Save(fs, fileVersion);
        }
        if (edit != null)
        {
            File.WriteAllText(file, edit(File.ReadAllText(file)));
        }
        ByteArray ba = editor.GetDrawNodeByteArray();
        ByteCounter.ReadByteArray(ba, new BinaryReader(File.OpenRead(file)), file);
        return ba;
    }

    /// <summary>
    /// Runs draw inside the game's sprite batch on a target the size of the window and reads it
    /// back.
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
            return px;
        }
    }

    public static bool Red(Color c) { return c.R > 128 && c.B < 100; }
    public static bool Blue(Color c) { return c.B > 128 && c.R < 100; }
    public static bool Lit(Color c) { return c.R > 100 || c.G > 100 || c.B > 100; }

    /// <summary>
    /// The box of the pixels that match, in window pixels.
    /// </summary>
    public static Rectangle Box(LowGame game, Color[] px, Func<Color, bool> match)
    {
        int w = game.GraphicsDevice.PresentationParameters.BackBufferWidth;
        int minX = int.MaxValue, minY = int.MaxValue, maxX = -1, maxY = -1;
        for (int i = 0; i < px.Length; i++)
        {
            if (match(px[i]))
            {
                minX = Math.Min(minX, i % w); maxX = Math.Max(maxX, i % w);
                minY = Math.Min(minY, i / w); maxY = Math.Max(maxY, i / w);
            }
        }
        return maxX < 0 ? Rectangle.Empty : new Rectangle(minX, minY, maxX - minX + 1, maxY - minY + 1);
    }

    /// <summary>
    /// Asserts that box is w x h pixels (within tol) centred where the camera puts world point p.
    /// </summary>
    public static void AssertAt(LowGame game, Rectangle box, Vector2 p, CamInfo cam, float w, float h, float tol = 1.5f)
    {
        Vector2 at = TBox.PosToScreen(game.graphics, p, cam.Pos, cam.Zoom);
        Vector2 centre = new Vector2(box.X + 0.5f * box.Width, box.Y + 0.5f * box.Height);
        string msg = "box " + box + " expected centre " + at + " size " + w + "x" + h;
        Assert.True(Vector2.Distance(centre, at) <= tol, msg);
        Assert.True(Math.Abs(box.Width - w) <= tol && Math.Abs(box.Height - h) <= tol, msg);
    }
}

public class SpriteTests
{
    [Fact]
    public void QuadFromAPngIsDrawnWhereItsJointPutsIt()
    {
        GameHost.Run(game =>
        {
            DrawScene scene = new DrawScene(game, Vector2.Zero);
            scene.AddSkin("red", 20, 10, Color.Red);
            Mesh mesh = scene.Add(new Mesh("mesh"));
            Quad quad = scene.AddQuad(mesh, new Vector2(100, 50), "red");
            CamInfo cam = new CamInfo();
            Func<Rectangle> drawn = () => DrawScene.Box(game, DrawScene.Render(game, () => mesh.Draw(game.graphics, cam)), DrawScene.Red);

            DrawScene.AssertAt(game, drawn(), new Vector2(100, 50), cam, 20, 10);
            quad.Bind(scene.j1);
            DrawScene.AssertAt(game, drawn(), new Vector2(100, 50), cam, 20, 10);
            scene.j1.Pos = new Vector2(100, 100);
            scene.j1.Scale = new Vector2(2, 2);
            scene.Pose();
            DrawScene.AssertAt(game, drawn(), new Vector2(100, 200), cam, 40, 20);
            Assert.Equal(new Vector2(20, 10), quad.HalfSize);
        });
    }

    [Fact]
    public void BoundQuadsKeepTheirPlaceWhenBoundAndTurnWithTheirJoints()
    {
        GameHost.Run(game =>
        {
            DrawScene scene = new DrawScene(game, Vector2.Zero);
            scene.AddSkin("red", 20, 10, Color.Red);
            scene.AddSkin("blue", 20, 10, Color.Blue);
            CamInfo cam = new CamInfo();
            // j1 is already turned and scaled when the quads are bound to it.
            scene.j1.Angle = MathHelper.ToRadians(30);
            scene.j1.Scale = new Vector2(2, 2);
            scene.Pose();
            Mesh mesh = scene.Add(new Mesh("mesh"));
            Quad one = scene.AddQuad(mesh, new Vector2(100, 50), "red");
            Quad two = scene.AddQuad(mesh, new Vector2(100, -50), "blue");
            Func<Func<Color, bool>, Rectangle> drawn = match => DrawScene.Box(game, DrawScene.Render(game, () => mesh.Draw(game.graphics, cam)), match);
            drawn(DrawScene.Red);

            one.Bind(scene.j1);
            two.Bind(scene.j0, scene.j1);
            DrawScene.AssertAt(game, drawn(DrawScene.Red), new Vector2(100, 50), cam, 20, 10);
            DrawScene.AssertAt(game, drawn(DrawScene.Blue), new Vector2(100, -50), cam, 20, 10);
            // Unbound, the quad on two joints stays where it was, then is bound again.
            two.Unbind();
            DrawScene.AssertAt(game, drawn(DrawScene.Blue), new Vector2(100, -50), cam, 20, 10);
            two.Bind(scene.j0, scene.j1);

            // A quarter turn more: the quad turns about j1.
            scene.j1.Angle = MathHelper.ToRadians(120);
            scene.Pose();
            DrawScene.AssertAt(game, drawn(DrawScene.Red), new Vector2(50, 0), cam, 10, 20);

            // j0 turned a quarter carries j1 to (0, 100); the quad on two joints follows the
            // nearer one (j1) and turns with the first (j0).
            scene.j0.Angle = MathHelper.PiOver2;
            scene.Pose();
            DrawScene.AssertAt(game, drawn(DrawScene.Blue), new Vector2(50, 100), cam, 10, 20);
            DrawScene.AssertAt(game, drawn(DrawScene.Red), new Vector2(0, 50), cam, 20, 10);
        });
    }

    [Fact]
    public void RetexturedQuadsDrawTheNewPngAndAutoResizeKeepsTheirSize()
    {
        GameHost.Run(game =>
        {
            DrawScene scene = new DrawScene(game, Vector2.Zero);
            string redPath = scene.AddSkin("red", 20, 10, Color.Red);
            string bluePath = scene.AddSkin("blue", 40, 20, Color.Blue);
            CamInfo cam = new CamInfo();
            Mesh mesh = scene.Add(new Mesh("mesh"));
            scene.AddQuad(mesh, new Vector2(-100, 0), "red");
            scene.AddQuad(mesh, new Vector2(100, 0), "red");
            Texture2D red = game.fileMan.LoadTexture(game.graphics, redPath, "red", null);
            Texture2D blue = game.fileMan.LoadTexture(game.graphics, bluePath, "blue", null);

            // Only the selected quad takes the new png at its own size.
            mesh.QuadStart.Next.Selected = true;
            Mesh.RecursiveSetTexturePath(mesh.QuadStart, game, "blue", 1, false, true, null);
            Color[] px = DrawScene.Render(game, () => mesh.Draw(game.graphics, cam));
            DrawScene.AssertAt(game, DrawScene.Box(game, px, DrawScene.Red), new Vector2(-100, 0), cam, 20, 10);
            DrawScene.AssertAt(game, DrawScene.Box(game, px, DrawScene.Blue), new Vector2(100, 0), cam, 40, 20);
            Assert.Equal(1, ((Quad)mesh.QuadStart.Next).TextureIndex);

            // Swapping the red skin for the blue one: resized first, the quads keep 20 x 10.
            bool changed = false;
            Mesh.RecursiveAutoResizeQuad(mesh.QuadStart, scene, "blue", blue, "red", red, ref changed);
            Mesh.RecursiveSetTexturePath(mesh.QuadStart, game, "blue", 1, false, false, null);
            px = DrawScene.Render(game, () => mesh.Draw(game.graphics, cam));
            Assert.True(changed);
            DrawScene.AssertAt(game, DrawScene.Box(game, px, DrawScene.Blue), new Vector2(5, 0), cam, 230, 20);
            Assert.Equal(Rectangle.Empty, DrawScene.Box(game, px, DrawScene.Red));
        });
    }

    [Fact]
    public void SavedMeshLoadsBoundToItsJointsAndDrawsTheSame()
    {
        GameHost.Run(game =>
        {
            DrawScene scene = new DrawScene(game, Vector2.Zero);
            scene.AddSkin("red", 20, 10, Color.Red);
            CamInfo cam = new CamInfo();
            Mesh mesh = scene.Add(new Mesh("mesh"));
            Quad one = scene.AddQuad(mesh, new Vector2(100, 50), "red");
            Quad two = scene.AddQuad(mesh, new Vector2(-30, -40), "red");
            Quad free = scene.AddQuad(mesh, new Vector2(-200, 0), "red");
            free.Angle = 0.5f;
            DrawScene.Render(game, () => mesh.Draw(game.graphics, cam));
            one.Bind(scene.j1);
            two.Bind(scene.j0, scene.j1);
            Mesh.RecursiveSetBlendMode(mesh.QuadStart, Blend.One);

            Mesh loaded = scene.Add(new Mesh("loaded"));
            loaded.Load(scene.SaveAndRead(mesh), scene.fileVersion, null, null);
            // An older file kept four vertex offsets per bound quad; only the first is used.
            Mesh old = scene.Add(new Mesh("old"));
            old.Load(scene.SaveAndRead(mesh, FourVertexOffsets), scene.fileVersion, null, null);

            scene.j0.Angle = 0.3f;
            scene.j1.Pos = new Vector2(80, 60);
            scene.Pose();
            Color[] want = DrawScene.Render(game, () => mesh.Draw(game.graphics, cam));
            Assert.Equal(want, DrawScene.Render(game, () => loaded.Draw(game.graphics, cam)));
            Assert.Equal(want, DrawScene.Render(game, () => old.Draw(game.graphics, cam)));
            Quad q = loaded.QuadStart;
            Assert.Equal(new[] { scene.j1, scene.j0, null }, new[] { q.BindJoint, q.Next.BindJoint, q.Next.Next.BindJoint });
            Assert.Equal(scene.j1, q.Next.BindJointTwo);
            Assert.All(new[] { q, (Quad)q.Next, (Quad)q.Next.Next }, x => Assert.Equal(Blend.One, x.BlendMode));
        });
    }

    /// <summary>
    /// Rewrites each bound quad's one vertex offset record as four, as older files stored them.
    /// </summary>
    static string FourVertexOffsets(string text)
    {
        var lines = text.Split('\n').ToList();
        int count = int.Parse(lines[1]);
        int at = 2;
        for (int n = 0; n < count; n++)
        {
            // type, id, name, drawOn, expanded, texture, angle, pos, scale, tint, alpha, uvs, blend
            at += 20;
            bool bound = lines[at] != "-1";
            at++;
            if (bound)
            {
                lines[at] = "4";
                var record = lines.GetRange(at + 1, 11);
                for (int k = 0; k < 3; k++) lines.InsertRange(at + 12, record);
                at += 1 + 4 * 11;
            }
            at++; // second joint
        }
        return string.Join("\n", lines);
    }

    [Fact]
    public void CopiedMeshKeepsEveryQuadAndBindsToTheJointsOfItsOwnScene()
    {
        GameHost.Run(game =>
        {
            DrawScene scene = new DrawScene(game, Vector2.Zero);
            scene.AddSkin("red", 20, 10, Color.Red);
            CamInfo cam = new CamInfo();
            Mesh mesh = scene.Add(new Mesh("mesh"));
            scene.AddQuad(mesh, new Vector2(100, 50), "red").Bind(scene.j1);
            scene.AddQuad(mesh, new Vector2(0, -50), "red").Bind(scene.j0);
            Mesh loaded = scene.Add(new Mesh("loaded"));
            loaded.Load(scene.SaveAndRead(mesh), scene.fileVersion, null, null);

            // A second instance of the same art, its skeleton 200 to the left.
            DrawScene other = new DrawScene(game, new Vector2(-200, 0));
            other.AddSkin("red", 20, 10, Color.Red);
            Mesh copy = other.Add(new Mesh("copy"));
            copy.Copy(loaded, game.graphics, null, game.fileMan, game.worldMatrix, game.viewMatrix, game.projectionMatrix);

            Assert.Equal(new[] { other.j1, other.j0 }, new[] { copy.QuadStart.BindJoint, copy.QuadStart.Next.BindJoint });
            Color[] px = DrawScene.Render(game, () => copy.Draw(game.graphics, cam));
            DrawScene.AssertAt(game, DrawScene.Box(game, px, DrawScene.Red), new Vector2(-150, 0), cam, 120, 110);
            Mesh again = other.Add(new Mesh("again"));
            again.Load(other.SaveAndRead(copy), other.fileVersion, null, null);
            Assert.Equal(px, DrawScene.Render(game, () => again.Draw(game.graphics, cam)));
        });
    }

    [Fact]
    public void GatheredExtentsBoundTheDrawnQuads()
    {
        GameHost.Run(game =>
        {
            DrawScene scene = new DrawScene(game, Vector2.Zero);
            scene.AddSkin("red", 20, 10, Color.Red);
            CamInfo cam = new CamInfo();
            Mesh mesh = scene.Add(new Mesh("mesh"));
            mesh.GatherExtents(game.graphics);
            Assert.Equal(0f, mesh.VertExtentRadius);

            scene.AddQuad(mesh, new Vector2(100, -50), "red").Bind(scene.j1);
            scene.AddQuad(mesh, new Vector2(60, 40), "red").Angle = MathHelper.PiOver2;
            scene.j1.Angle = MathHelper.PiOver2;
            scene.j1.Scale = new Vector2(2, 2);
            scene.Pose();
            mesh.GatherExtents(game.graphics);
            Rectangle box = DrawScene.Box(game, DrawScene.Render(game, () => mesh.Draw(game.graphics, cam)), DrawScene.Red);
            Vector2 size = mesh.Extents.max - mesh.Extents.min;
            DrawScene.AssertAt(game, box, 0.5f * (mesh.Extents.min + mesh.Extents.max), cam, size.X, size.Y);
            Assert.Equal(0.5f * size.Length(), mesh.VertExtentRadius, 3);
        });
    }

    /// <summary>
    /// The last quad's six vertices in the array that quads fill.
    /// </summary>
    class Filled : Quad
    {
        Filled() : base(null, Vector2.Zero, null, null, null, null, null, null, Matrix.Identity, Matrix.Identity, Matrix.Identity) { }
        public static VertexPositionColorTexture Vertex(int i) { return quadVertices[vertexIndex - 6 + i]; }
    }

    [Fact]
    public void DynamicQuadsFillTheirCornersInTheirTintAndArePickedWhereDrawn()
    {
        GameHost.Run(game =>
        {
            DrawScene scene = new DrawScene(game, Vector2.Zero);
            scene.AddSkin("red", 20, 10, Color.Red);
            Mesh mesh = scene.Add(new Mesh("mesh"));
            Quad a = scene.AddQuad(mesh, Vector2.Zero, "red");
            Quad b = scene.AddQuad(mesh, Vector2.Zero, "red");
            CamInfo cam = new CamInfo();
            // top-left, top-right, bottom-left and bottom-right corners of 20 x 10 about c
            Func<Vector2, Vector2[]> corners = c => new[] { c + new Vector2(-10, 5), c + new Vector2(10, 5), c + new Vector2(-10, -5), c + new Vector2(10, -5) };
            DrawScene.Render(game, () =>
            {
                a.DrawDynamics(corners(new Vector2(100, 50)), Vector3.One, 1, null, Blend.InverseSourceAlpha, game.graphics, cam);
                b.DrawDynamics(corners(Vector2.Zero), new Vector3(1, 0.5f, 0), 1, null, Blend.InverseSourceAlpha, game.graphics, cam);
            });
            Assert.Equal(new Color(255, 127, 0, 255), Filled.Vertex(0).Color);
            // the two triangles share corners 1 and 2
            Assert.Equal(Filled.Vertex(2).TextureCoordinate, Filled.Vertex(3).TextureCoordinate);
            Assert.Equal(Filled.Vertex(1).TextureCoordinate, Filled.Vertex(4).TextureCoordinate);
            // the mouse at the origin is over b only
            Assert.Equal(new[] { false, true }, new[] { a.MouseTouching(new GameMouse(), cam), b.MouseTouching(new GameMouse(), cam) });
        });
    }

    [Fact]
    public void IntelScaleKeepsPowersOfTwoAndPadsOtherSizes()
    {
        float[] scales = { 1, 1, 1 };
        QuadOneJoint.FindIntelScale(ref scales[0], 64);
        QuadOneJoint.FindIntelScale(ref scales[1], 2);
        QuadOneJoint.FindIntelScale(ref scales[2], 100);
        Assert.Equal(new[] { 1f, 1f, 0.78125f }, scales);
    }

    [Fact]
    public void QuadsDrawWithTheirBlendModeAndOneWithoutATextureDrawsNothing()
    {
        GameHost.Run(game =>
        {
            DrawScene scene = new DrawScene(game, Vector2.Zero);
            scene.AddSkin("green", 20, 10, Color.Lime);
            Mesh mesh = scene.Add(new Mesh("mesh"));
            // both added, so a frame starts in the blend the last one ended in
            scene.AddQuad(mesh, new Vector2(-50, 0), "missing").BlendMode = Blend.One;
            scene.AddQuad(mesh, Vector2.Zero, "green").BlendMode = Blend.One;
            CamInfo cam = new CamInfo();
            int w = game.GraphicsDevice.PresentationParameters.BackBufferWidth;
            Point at = TBox.PosToScreen(game.graphics, Vector2.Zero, cam.Pos, cam.Zoom).ToPoint();
            // added onto red, in one frame and the next
            for (int i = 0; i < 2; i++)
            {
                Color[] px = DrawScene.Render(game, () => { game.GraphicsDevice.Clear(Color.Red); mesh.Draw(game.graphics, cam); });
                Assert.Equal(Color.Yellow, px[at.Y * w + at.X]);
            }
        });
    }
}
