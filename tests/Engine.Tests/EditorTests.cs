using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;

/// <summary>
/// The level editor's pieces the engine holds: outliner boxes, hot-key buttons, the message
/// console, the UV tool, debug drawing and picking. The editor is the caller; these tests call the
/// pieces as it would, with input fed as MonoGame state.
/// </summary>
public class EditorTests
{
    static MouseState MouseAt(Vector2 pos, bool left = false, bool right = false, bool middle = false)
    {
        return new MouseState((int)pos.X, (int)pos.Y, 0, left ? ButtonState.Pressed : ButtonState.Released,
            middle ? ButtonState.Pressed : ButtonState.Released, right ? ButtonState.Pressed : ButtonState.Released,
            ButtonState.Released, ButtonState.Released);
    }

    /// <summary>
    /// A left click at pos: a frame with the button up, then a frame with it down.
    /// </summary>
    static void Click(GameMouse mouse, Vector2 pos)
    {
        mouse.Update(MouseAt(pos));
        mouse.Update(MouseAt(pos, left: true));
    }

    static void SetKeys(LowGame game, Keys[] old, Keys[] now)
    {
        game.oldPressedKeys = old;
        game.pressedKeys = now;
    }

    static BitmapFont Font(LowGame game)
    {
        if (LowGame.currentFontMax == 0)
        {
            game.AddFont("Font");
        }
        return LowGame.fonts[0];
    }

    /// <summary>
    /// Draws into a black render target the size of the window and returns its pixels.
    /// </summary>
    static Color[] Render(LowGame game, Action draw)
    {
        GraphicsDevice device = game.GraphicsDevice;
        PresentationParameters pp = device.PresentationParameters;
        using (RenderTarget2D target = new RenderTarget2D(device, pp.BackBufferWidth, pp.BackBufferHeight))
        {
            device.SetRenderTarget(target);
            device.Clear(Color.Black);
            draw();
            device.SetRenderTarget(null);
            Color[] pixels = new Color[target.Width * target.Height];
            target.GetData(pixels);
            return pixels;
        }
    }

    /// <summary>
    /// The brightest channel of any pixel in the window rectangle r.
    /// </summary>
    static int Brightest(LowGame game, Color[] pixels, Rectangle r)
    {
        int width = game.GraphicsDevice.PresentationParameters.BackBufferWidth;
        int best = 0;
        for (int y = r.Top; y < r.Bottom; y++)
        {
            for (int x = r.Left; x < r.Right; x++)
            {
                Color c = pixels[y * width + x];
                best = Math.Max(best, Math.Max(c.R, Math.Max(c.G, c.B)));
            }
        }
        return best;
    }

    /// <summary>
    /// The window pixel of a world point under the game's camera, as DebugDraw places it.
    /// </summary>
    static Point WorldToWindow(LowGame game, Vector2 p)
    {
        Vector2 s = TBox.PosToScreen(game.graphics, p, game.camInfo.Pos, game.camInfo.Zoom);
        return new Point((int)Math.Round(s.X), (int)Math.Round(s.Y));
    }

    static Rectangle Around(Point p, int r)
    {
        return new Rectangle(p.X - r, p.Y - r, 2 * r + 1, 2 * r + 1);
    }

    static void AssertBoxesMirror(AnimNode node)
    {
        for (; node != null; node = node.Next)
        {
            Assert.Same(node.StartChild?.nodeBox, node.nodeBox.Child);
            Assert.Same(node.Next?.nodeBox, node.nodeBox.Next);
            AssertBoxesMirror(node.StartChild);
        }
    }

    [Fact]
    public void AnAnimNodeTreeAndItsOutlinerBoxesStayInStepOnInsertAndDelete()
    {
        GameHost.Run(game =>
        {
            Font(game);
            Scene scene = new Scene(game, "scene");
            Skeleton skel = new Skeleton("skel");
            scene.Child = skel;
            Joint a = skel.AddJoint(scene, Vector2.Zero);
            Joint b = skel.AddJoint(scene, new Vector2(0, 10));
            Joint c = skel.AddJoint(scene, new Vector2(0, 20));
            Joint d = new Joint(scene, Vector2.Zero, "d");
            c.SetChildDirect(d);
            Joint e = new Joint(scene, Vector2.Zero, "e");
            c.SetChildDirect(e);
            AssertBoxesMirror(scene);

            // before a first child, before a middle one
            Joint f = new Joint(scene, Vector2.Zero, "f");
            b.Insert(f);
            Joint g = new Joint(scene, Vector2.Zero, "g");
            c.Insert(g);
            Assert.Same(f, a.StartChild);
            AssertBoxesMirror(scene);

            // a middle child, then an insert where it was, the first child, the last child
            b.Delete();
            AssertBoxesMirror(scene);
            Joint k = new Joint(scene, Vector2.Zero, "k");
            g.Insert(k);
            AssertBoxesMirror(scene);
            f.Delete();
            Assert.Same(k, a.StartChild);
            AssertBoxesMirror(scene);
            Joint h = new Joint(scene, Vector2.Zero, "h");
            c.Insert(h);
            c.Delete();
            AssertBoxesMirror(scene);
            Assert.Same(h, g.Next);
            Assert.Null(h.Next);
            // the deleted joint keeps its subtree and its boxes
            AssertBoxesMirror(c);
            Assert.Same(d.nodeBox, c.nodeBox.Child);

            // a joint added under a selected one
            g.ToggleSelect();
            Assert.True(g.nodeBox.ON);
            Joint i = skel.AddJoint(scene, Vector2.Zero);
            Joint j = skel.AddJoint(scene, Vector2.Zero);
            Assert.Same(g, i.Parent);
            AssertBoxesMirror(scene);
            AssertRowsFollowTree(game, scene);

            // Without outliner boxes (a game, not the editor) a selection a frame old is cleared.
            LowGame.allowTBoxes = false;
            try
            {
                Joint n = new Joint(scene, Vector2.Zero, "n");
                n.Selected = true;
                n.Update(null, null, null);
                AnimNode.RecursiveClearOldSelected(n);
                Assert.False(n.Selected);
            }
            finally
            {
                LowGame.allowTBoxes = true;
            }
        });
    }

    /// <summary>
    /// Expands the outliner rooted at scene's box and clicks each row: the box there must be that
    /// of the node in the same place of a walk down the node tree.
    /// </summary>
    static void AssertRowsFollowTree(LowGame game, Scene scene)
    {
        List<(AnimNode node, int depth)> rows = new List<(AnimNode, int)>();
        void Walk(AnimNode node, int depth)
        {
            for (; node != null; node = node.Next)
            {
                rows.Add((node, depth));
                if (node.StartChild != null)
                {
                    node.nodeBox.Expander.ON = true;
                    Walk(node.StartChild, depth + 1);
                }
            }
        }
        Walk(scene, 0);
        float row = Font(game).LineHeight + 7;
        GameMouse mouse = new GameMouse();
        for (int k = 0; k < rows.Count; k++)
        {
            bool wasOn = rows[k].node.nodeBox.ON;
            Click(mouse, new Vector2(16 * rows[k].depth + 3, (k + 0.5f) * row));
            Assert.True(scene.nodeBox.Update(mouse));
            Assert.NotEqual(wasOn, rows[k].node.nodeBox.ON);
        }
    }

    /// <summary>
    /// Saves skel and loads it into a new skeleton under a scene, handing onCallback to Load as
    /// the editor does.
    /// </summary>
    static Skeleton SaveAndLoad(LowGame game, Skeleton skel, TBox.ONCallback onCallback)
    {
        string file = Path.Combine(Path.GetTempPath(), "low_skel_" + Guid.NewGuid() + ".txt");
        using (FileStream fs = File.Create(file))
        {
            skel.Save(fs, 1);
        }
        Scene scene = new Scene(game, "scene");
        Skeleton loaded = new Skeleton("loaded");
        scene.Child = loaded;
        ByteArray bytes = new ByteArray(1 << 16);
        ByteCounter.ReadByteArray(bytes, new BinaryReader(File.OpenRead(file)), file);
        bytes.maxBytes = bytes.arrayCount;
        loaded.Load(bytes, 1, onCallback, null);
        File.Delete(file);
        return loaded;
    }

    [Fact]
    public void AClickOnABoxTogglesItAndCallsItsCallback()
    {
        GameHost.Run(game =>
        {
            BitmapFont font = Font(game);
            Scene scene = new Scene(game, "scene");
            Skeleton skel = new Skeleton("skel");
            scene.Child = skel;
            skel.AddJoint(scene, Vector2.Zero);
            skel.AddJoint(scene, new Vector2(0, 10));
            List<TBox> called = new List<TBox>();
            Skeleton loaded = SaveAndLoad(game, skel, box => called.Add(box));
            Joint root = loaded.JointStart;
            Joint child = (Joint)root.StartChild;
            // Load leaves the root selected, so its box is ON.
            Assert.True(root.nodeBox.ON);

            // The outliner is rooted at the scene's box: scene, skeleton, root joint and child one
            // row each, each indented under its parent, once their parents are expanded.
            AnimNode.ExpandParents(child);
            TBox outliner = loaded.ParentScene.nodeBox;
            float row = font.LineHeight + 7;
            Vector2 rootRow = new Vector2(36, 2.5f * row);
            Vector2 childRow = new Vector2(52, 3.5f * row);
            GameMouse mouse = new GameMouse();

            Click(mouse, rootRow);
            Assert.True(outliner.Update(mouse));
            Assert.False(root.nodeBox.ON);
            Assert.Equal(new TBox[] { root.nodeBox }, called);

            // held, not a new press: nothing
            mouse.Update(MouseAt(rootRow, left: true));
            Assert.False(outliner.Update(mouse));
            Click(mouse, childRow);
            Assert.True(outliner.Update(mouse));
            Assert.True(child.nodeBox.ON);
            Assert.Same(child.nodeBox, called[1]);

            // collapsed: the child row is gone; a click on the expander beside the box opens it
            root.nodeBox.Expander.ON = false;
            Click(mouse, childRow);
            Assert.False(outliner.Update(mouse));
            Click(mouse, new Vector2(32 + font.MeasureString(root.nodeBox.Text) + 10, rootRow.Y));
            Assert.True(outliner.Update(mouse));
            Assert.True(root.nodeBox.Expander.ON);
            Assert.Equal(2, called.Count);
            Click(mouse, childRow);
            Assert.True(outliner.Update(mouse));
            Assert.False(child.nodeBox.ON);
            // an inactive box, with its children, takes no click
            root.nodeBox.Active = false;
            Click(mouse, rootRow);
            Assert.False(outliner.Update(mouse));
            Click(mouse, childRow);
            Assert.False(outliner.Update(mouse));
            Assert.Equal(3, called.Count);
        });
    }

    [Fact]
    public void TheClickThatOpensABoxLeavesItsChildrenUntilTheyAreLaidOut()
    {
        GameHost.Run(game =>
        {
            BitmapFont font = Font(game);
            Scene scene = new Scene(game, "s");
            Skeleton skel = new Skeleton("a skeleton with a long name");
            scene.Child = skel;
            GameMouse mouse = new GameMouse();
            // the scene's "+" lies where its unplaced child's box would be, at the corner
            Click(mouse, new Vector2(font.MeasureString("s") + 10, 5));
            Assert.True(scene.nodeBox.Update(mouse));
            Assert.True(scene.nodeBox.Expander.ON);
            Assert.False(skel.nodeBox.ON);
            Click(mouse, new Vector2(19, 1.5f * (font.LineHeight + 7)));
            Assert.True(scene.nodeBox.Update(mouse));
            Assert.True(skel.nodeBox.ON);
        });
    }

    [Fact]
    public void OutlinerDrawsItsBoxesWithSelectedLighterAndHiddenNodesGrey()
    {
        GameHost.Run(game =>
        {
            BitmapFont font = Font(game);
            Scene scene = new Scene(game, "scene");
            Skeleton skel = new Skeleton("skel");
            scene.Child = skel;
            Joint root = skel.AddJoint(scene, Vector2.Zero);
            Joint shown = skel.AddJoint(scene, Vector2.Zero);
            Joint hidden = skel.AddJoint(scene, Vector2.Zero);
            AnimNode.ExpandParents(shown);
            shown.ToggleSelect();
            AnimNode.RecursiveDrawOnToggle(hidden, false);
            Assert.True(hidden.nodeBox.ObjHidden);

            int row = (int)font.LineHeight + 7;
            Color[] pixels = Render(game, () => scene.nodeBox.Draw(game.graphics, null));
            // text rows: the shown joint's white, the hidden joint's grey
            Rectangle shownText = new Rectangle(52, 3 * row + 3, 20, row - 7);
            Rectangle hiddenText = new Rectangle(52, 4 * row + 3, 20, row - 7);
            Assert.Equal(255, Brightest(game, pixels, shownText));
            Assert.InRange(Brightest(game, pixels, hiddenText), 100, 160);
            // the selected box is lighter than its unselected sibling
            Color on = pixels[(3 * row + 1) * game.GraphicsDevice.PresentationParameters.BackBufferWidth + 50];
            Color off = pixels[(4 * row + 1) * game.GraphicsDevice.PresentationParameters.BackBufferWidth + 50];
            Assert.True(on.B > off.B && on.R > off.R);
            // nothing below the last row
            Assert.Equal(0, Brightest(game, pixels, new Rectangle(0, 5 * row + 2, 200, 50)));
        });
    }

    [Fact]
    public void ChangeBoxHotKeyTogglesItWhileActiveAndItsLabelFollowsTheMouse()
    {
        GameHost.Run(game =>
        {
            BitmapFont font = Font(game);
            ChangeBox box = new ChangeBox(game, "Quad", Keys.Q, new Vector2(600, 10), TBox.buttonColor, font, LowGame.colorSquare);
            Keys[] none = new Keys[0];
            Keys[] q = new[] { Keys.Q };
            SetKeys(game, none, q);
            Assert.True(box.PostUpdate(game.gameMouse));
            Assert.True(box.ON);
            // held: no new press
            SetKeys(game, q, q);
            Assert.False(box.PostUpdate(game.gameMouse));
            Assert.True(box.ON);
            SetKeys(game, none, new[] { Keys.W });
            Assert.False(box.PostUpdate(game.gameMouse));
            SetKeys(game, none, q);
            Assert.True(box.PostUpdate(game.gameMouse));
            Assert.False(box.ON);
            // inactive: the key does nothing
            box.Active = false;
            Assert.False(box.PostUpdate(game.gameMouse));
            Assert.False(box.ON);
            box.Active = true;
            Assert.True(box.PostUpdate(game.gameMouse));

            GameMouse mouse = new GameMouse();
            mouse.Update(MouseAt(new Vector2(300, 300)));
            Rectangle label = new Rectangle(306, 306, (int)font.MeasureString("Quad"), (int)font.LineHeight);
            Rectangle button = new Rectangle(600, 10, 20, 10);
            Color[] pixels = Render(game, () => box.Draw(game.graphics, mouse));
            Assert.Equal(255, Brightest(game, pixels, label));
            Assert.True(Brightest(game, pixels, button) > 0);
            box.ON = false;
            pixels = Render(game, () => box.Draw(game.graphics, mouse));
            Assert.Equal(0, Brightest(game, pixels, label));
            Assert.True(Brightest(game, pixels, button) > 0);
        });
    }

    [Fact]
    public void GameConsoleShowsNewTextForItsTimeThenHides()
    {
        GameHost.Run(game =>
        {
            BitmapFont font = Font(game);
            GameConsole console = new GameConsole(new Vector2(20, 400), TBox.buttonColor, font, LowGame.colorSquare);
            Rectangle area = new Rectangle(20, 400, 40, (int)font.LineHeight);
            Func<int> shown = () => Brightest(game, Render(game, () => console.Draw(game.graphics, game.debugDraw)), area);
            Assert.Equal(0, shown());
            console.ShowString = "saved";
            Assert.True(shown() > 0);
            console.Update(1500);
            Assert.True(shown() > 0);
            console.Update(600);
            Assert.Equal(0, shown());
            console.Update(600);
            // new text, even the same text, shows again for the full time
            console.ShowString = "saved";
            console.Update(1900);
            Assert.True(shown() > 0);
            Assert.Equal("saved", console.ShowString);
        });
    }
    /// <summary>
    /// A png, left half red and right half blue, in a folder of its own; returns its path.
    /// </summary>
    static string MakePng(LowGame game, int width, int height)
    {
        string dir = Path.Combine(Path.GetTempPath(), "low_tex_" + Guid.NewGuid());
        Directory.CreateDirectory(dir);
        string file = Path.Combine(dir, "tex.png");
        Color[] texels = new Color[width * height];
        for (int i = 0; i < texels.Length; i++)
        {
            texels[i] = i % width < width / 2 ? Color.Red : Color.Blue;
        }
        using (Texture2D tex = new Texture2D(game.GraphicsDevice, width, height))
        using (FileStream fs = File.Create(file))
        {
            tex.SetData(texels);
            tex.SaveAsPng(fs, width, height);
        }
        return file;
    }

    static Quad AddQuad(LowGame game, Scene scene, string png, Vector2 pos)
    {
        Mesh mesh = new Mesh("mesh");
        scene.Child = mesh;
        FileMan fileMan = new FileMan(game, Path.GetDirectoryName(png), false);
        return mesh.AddQuad(pos, game.graphics, "tex.png", png, null, fileMan, game.worldMatrix, game.viewMatrix,
            game.projectionMatrix);
    }

    [Fact]
    public void UVToolKeysAndMouseChangeTheUVsAndApplyChangeSetsThemOnASelectedQuad()
    {
        GameHost.Run(game =>
        {
            BitmapFont font = Font(game);
            string png = MakePng(game, 64, 64);
            UVTool tool = new UVTool(game, new Vector2(700, 10), TBox.buttonColor, font, LowGame.colorSquare);
            tool.LoadTexture(png, null);
            GameMouse mouse = new GameMouse();
            mouse.Update(MouseAt(new Vector2(400, 400)));

            // The tool draws in a viewport of its own, 425 pixels square, which the texture fills
            // and in which a UV corner u, v lies at pixel (425u, 425v). Shown only while ON.
            tool.uvMin = new Vector2(0.25f, 0.25f);
            tool.uvMax = new Vector2(0.75f, 0.5f);
            Func<Color[]> draw = () => Render(game, () =>
            {
                game.GraphicsDevice.Viewport = new Viewport(0, 0, 425, 425);
                tool.Draw(game.graphics, mouse, game.debugDraw);
            });
            int w = game.GraphicsDevice.PresentationParameters.BackBufferWidth;
            Assert.Equal(Color.Black, draw()[10 * w + 10]);
            tool.ON = true;
            Color[] pixels = draw();
            Assert.Equal(Color.Red, pixels[10 * w + 10]);
            Assert.Equal(Color.Blue, pixels[415 * w + 415]);
            Assert.Equal(Color.Red, pixels[150 * w + 150]);
            Func<int, int, bool> white = (x, y) =>
                Array.Exists(pixels[(y * w + x - 2)..(y * w + x + 3)], c => c == Color.White);
            Assert.True(white(106, 150) && white(319, 150));
            Assert.False(white(150, 150) || white(340, 150));

            bool accept = false;
            Keys[] none = new Keys[0];
            Func<Keys, bool> press = key =>
            {
                SetKeys(game, none, new[] { key });
                mouse.Update(MouseAt(new Vector2(400, 400)));
                return tool.UpdateInput(mouse, true, ref accept);
            };
            tool.uvMin = new Vector2(0.25f, 0.25f);
            tool.uvMax = new Vector2(0.75f, 0.5f);
            Assert.True(press(Keys.Left));
            Assert.Equal(new Vector2(0.75f, 0.25f), tool.uvMin);
            Assert.Equal(new Vector2(0.25f, 0.5f), tool.uvMax);
            Assert.True(press(Keys.Up));
            Assert.Equal(new Vector2(0.75f, 0.5f), tool.uvMin);
            Assert.Equal(new Vector2(0.25f, 0.25f), tool.uvMax);
            Assert.True(press(Keys.Home));
            Assert.Equal(Vector2.Zero, tool.uvMin);
            Assert.Equal(Vector2.One, tool.uvMax);
            // a quarter turn about the centre
            tool.uvMin = new Vector2(0.25f, 0.25f);
            tool.uvMax = new Vector2(0.75f, 0.75f);
            Assert.True(press(Keys.Right));
            Assert.Equal(0.25f, tool.uvMax.X, 5);
            Assert.Equal(0.75f, tool.uvMax.Y, 5);
            Assert.Equal(0.75f, tool.uvMin.X, 5);
            Assert.Equal(0.25f, tool.uvMin.Y, 5);
            Assert.Equal(MathHelper.PiOver2, tool.uvAngle, 5);
            Assert.True(press(Keys.Down));
            Assert.Equal(0, tool.uvAngle, 5);
            // a region that is not square keeps its shape: Right then Down gives back the start
            tool.uvMin = new Vector2(0.2f, 0.2f);
            tool.uvMax = new Vector2(0.6f, 0.4f);
            press(Keys.Right);
            press(Keys.Down);
            Assert.True(Vector2.Distance(new Vector2(0.2f, 0.2f), tool.uvMin) + Vector2.Distance(new Vector2(0.6f, 0.4f), tool.uvMax) < 1e-5f, tool.uvMin + " " + tool.uvMax);
            Assert.False(accept);
            Assert.True(press(Keys.Enter));
            Assert.True(accept);

            // the left button drags uvMin, the right uvMax, a pixel a thousandth, kept in 0..1
            press(Keys.Home);
            SetKeys(game, none, none);
            mouse.Update(MouseAt(new Vector2(100, 100), left: true));
            mouse.Update(MouseAt(new Vector2(200, 100), left: true));
            Assert.True(tool.UpdateInput(mouse, true, ref accept));
            Assert.Equal(0.1f, tool.uvMin.X, 5);
            // dragged down, v grows, as the preview draws it
            mouse.Update(MouseAt(new Vector2(200, 130), left: true));
            Assert.True(tool.UpdateInput(mouse, true, ref accept));
            Assert.Equal(0.03f, tool.uvMin.Y, 5);
            mouse.Update(MouseAt(new Vector2(0, 100), right: true));
            Assert.True(tool.UpdateInput(mouse, true, ref accept));
            Assert.Equal(0.8f, tool.uvMax.X, 5);
            Assert.Equal(0.1f, tool.uvMin.X, 5);
            mouse.Update(MouseAt(new Vector2(5000, 100), left: true, right: true));
            Assert.True(tool.UpdateInput(mouse, true, ref accept));
            Assert.Equal(1, tool.uvMin.X);
            Assert.Equal(1, tool.uvMax.X);
            // outside the work area, or with no button, the mouse changes nothing
            mouse.Update(MouseAt(new Vector2(0, 100), left: true));
            Assert.False(tool.UpdateInput(mouse, false, ref accept));
            mouse.Update(MouseAt(new Vector2(100, 100)));
            Assert.False(tool.UpdateInput(mouse, true, ref accept));
            Assert.Equal(1, tool.uvMin.X);

            Assert.True(press(Keys.Escape));
            Assert.False(tool.ON);

            Scene scene = new Scene(game, "scene");
            Quad quad = AddQuad(game, scene, png, Vector2.Zero);
            tool.uvMin = new Vector2(0.25f, 0);
            tool.uvMax = new Vector2(0.75f, 0.5f);
            Assert.False(tool.ApplyChange(quad, mouse));
            Assert.Equal(Vector2.One, quad.uvMax);
            Assert.False(tool.ApplyChange(null, mouse));
            quad.Selected = true;
            Assert.True(tool.ApplyChange(quad, mouse));
            Assert.Equal(new Vector2(0.25f, 0), quad.uvMin);
            Assert.Equal(new Vector2(0.75f, 0.5f), quad.uvMax);
            Assert.Equal(new Rectangle(16, 0, 32, 32), quad.sourceRect);
            Directory.Delete(Path.GetDirectoryName(png), true);
        });
    }

    [Fact]
    public void DebugDrawShowsSkeletonCollisionVerletQuadAndBBoxWhereTheCameraPutsThem()
    {
        GameHost.Run(game =>
        {
            Font(game);
            Vector2 oldCamPos = game.camInfo.Pos;
            float oldZoom = game.camInfo.Zoom;
            game.camInfo.Pos = new Vector2(40, -30);
            game.camInfo.Zoom = 0.8f;
            try
            {
                Scene scene = new Scene(game, "scene");
                Skeleton skel = new Skeleton("skel");
                scene.Child = skel;
                Joint j0 = skel.AddJoint(scene, new Vector2(-250, -150));
                j0.ToggleSelect();
                Joint j1 = skel.AddJoint(scene, new Vector2(0, 120));
                j0.ToggleSelect();
                j1.ToggleSelect();
                Joint j2 = skel.AddJoint(scene, new Vector2(0, 120));
                j1.ToggleSelect();
                Joint hidden = skel.AddJoint(scene, new Vector2(150, 0));
                hidden.DrawOn = false;
                skel.UpdateTree(1, 1, 16, null, 0);
                VerletNode chain = skel.AddVerletNode();
                chain.Bind(j0, j0, null, j2, null, null);
                chain.angleLimitSign[0] = 1;

                CollGroup colls = new CollGroup("colls");
                scene.Child = colls;
                CollNode circle = colls.AddColl(new Vector2(200, 120));
                circle.CollStyle = CollNode.Style.CIRCLE;
                CollNode rect = colls.AddColl(new Vector2(200, -100));
                rect.Scale = new Vector2(0.6f, 0.3f);
                rect.Angle = 0.3f;
                CollNode line = colls.AddColl(new Vector2(-100, 150));
                line.CollStyle = CollNode.Style.LINE;

                string png = MakePng(game, 64, 64);
                Quad quad = AddQuad(game, scene, png, new Vector2(-20, 40));
                BBox bbox = new BBox(new Vector2(30, 20), new Vector2(-30, -20));
                Vector2 bboxPos = new Vector2(-200, 200);

                // the quad's outline comes from where it was last drawn
                Render(game, () =>
                {
                    LowGame.SpriteBatchBegin();
                    ((Mesh)quad.Parent).Draw(game.graphics, game.camInfo);
                    LowGame.spriteBatch.End();
                });
                Color[] pixels = Render(game, () =>
                {
                    skel.DebugDraw(game.debugDraw, Vector3.One, false, false);
                    colls.DebugDraw(game.debugDraw);
                    ((Mesh)quad.Parent).DebugDraw(game.debugDraw);
                    bbox.DebugDraw(bboxPos, game.debugDraw, Vector3.One);
                    bbox.DebugDrawIgnoreCamera(bboxPos, game.debugDraw, Vector3.One);
                });
                Func<Vector2, bool> lit = p => Brightest(game, pixels, Around(WorldToWindow(game, p), 2)) > 0;

                // joints: a ring round each shown joint, none round the hidden one
                float r = j0.DebugRenderScaleX(j0.drawInfo);
                foreach (Joint j in new[] { j0, j1, j2 })
                {
                    Assert.True(lit(j.DrawPos + new Vector2(r, 0)) && lit(j.DrawPos - new Vector2(r, 0)));
                }
                Assert.False(lit(hidden.DrawPos + new Vector2(r, 0)));
                // the chain's angle limit: a green arc of radius 20 about its first joint
                float mid = 0.5f * (chain.angleLimitMin[0] + chain.angleLimitMax[0]) + j0.drawInfo.angle - MathHelper.PiOver2;
                Assert.True(lit(j0.DrawPos + 20 * MathHelp.AngToVector(mid)));
                // collision shapes: circle edge, turned rectangle corner, line end
                Assert.True(lit(circle.Pos + new Vector2(0, 50)) && lit(circle.Pos - new Vector2(50, 0)));
                Assert.True(lit(rect.Pos + MathHelp.RotateVector(new Vector2(30, 15), 0.3f)));
                Assert.True(lit(line.Pos + new Vector2(25, 25)) && lit(((CollTwoJoint)line).EndPos));
                // the quad's outline: its 64 pixel texture about its position
                Assert.True(lit(quad.Pos + new Vector2(32, 0)) && lit(quad.Pos + new Vector2(0, -32)));
                Assert.False(lit(quad.Pos + new Vector2(16, 0)) || lit(quad.Pos + new Vector2(40, 0)));
                // the box, once through the camera and once in centred pixels
                Assert.True(lit(bboxPos + new Vector2(30, 0)) && lit(bboxPos + new Vector2(0, -20)));
                int w = game.GraphicsDevice.PresentationParameters.BackBufferWidth;
                int h = game.GraphicsDevice.PresentationParameters.BackBufferHeight;
                Assert.True(Brightest(game, pixels, Around(new Point(w / 2 - 170, h / 2 - 200), 1)) > 0);
                Directory.Delete(Path.GetDirectoryName(png), true);
            }
            finally
            {
                game.mouseWorldPos = Vector2.Zero;
                game.camInfo.Pos = oldCamPos;
                game.camInfo.Zoom = oldZoom;
            }
        });
    }

    /// <summary>
    /// Picking goes through the editor's hook LowGame.MouseScreenPos, the mouse in the world; the
    /// base game's hook puts it at the world origin, so the shapes are placed about it.
    /// </summary>
    [Fact]
    public void MouseTouchingFindsJointsQuadsCollisionShapesAndTextUnderTheMouse()
    {
        GameHost.Run(game =>
        {
            Font(game);
            Vector2 oldCamPos = game.camInfo.Pos;
            float oldZoom = game.camInfo.Zoom;
            GameMouse mouse = new GameMouse();
            string png = MakePng(game, 64, 64);
            try
            {
                Scene scene = new Scene(game, "scene");
                Skeleton skel = new Skeleton("skel");
                scene.Child = skel;
                Joint joint = skel.AddJoint(scene, Vector2.Zero);
                CollGroup colls = new CollGroup("colls");
                scene.Child = colls;
                CollNode circle = colls.AddColl(Vector2.Zero);
                circle.CollStyle = CollNode.Style.CIRCLE;
                CollNode rect = colls.AddColl(Vector2.Zero);
                // the older one-joint shapes, as files load them, pick as the two-joint ones do
                CollNode oneCircle = new CollOneJoint(Vector2.Zero, "one");
                oneCircle.CollStyle = CollNode.Style.CIRCLE;
                CollNode oneRect = new CollOneJoint(Vector2.Zero, "one");
                TextGroup texts = new TextGroup("texts");
                scene.Child = texts;
                TextNode text = texts.AddTextNode(Vector2.Zero);
                Quad quad = AddQuad(game, scene, png, Vector2.Zero);

                // Each shape placed at offset from the mouse, under a camera; which are found, in
                // the order joint, circle, rectangle, text, quad. A joint reaches its debugRad
                // plus the mouse's half size in pixels; the rest their shapes plus the mouse's.
                Func<Vector2, float, float, Vector2, bool[]> touching = (camPos, zoom, angle, offset) =>
                {
                    offset += game.mouseWorldPos;
                    game.camInfo.Pos = camPos;
                    game.camInfo.Zoom = zoom;
                    joint.Pos = offset;
                    skel.UpdateTree(1, 1, 16, null, 0);
                    circle.Pos = offset;
                    rect.Pos = offset;
                    rect.Angle = angle;
                    oneCircle.Pos = offset;
                    oneRect.Pos = offset;
                    oneRect.Angle = angle;
                    text.Pos = offset;
                    text.Angle = angle;
                    quad.Pos = offset;
                    quad.Angle = angle;
                    Render(game, () =>
                    {
                        LowGame.SpriteBatchBegin();
                        ((Mesh)quad.Parent).Draw(game.graphics, game.camInfo);
                        LowGame.spriteBatch.End();
                    });
                    Assert.Equal(circle.MouseTouching(mouse, game.camInfo), oneCircle.MouseTouching(mouse, game.camInfo));
                    Assert.Equal(rect.MouseTouching(mouse, game.camInfo), oneRect.MouseTouching(mouse, game.camInfo));
                    return new[] { joint.MouseTouching(mouse, game.camInfo), circle.MouseTouching(mouse, game.camInfo),
                        rect.MouseTouching(mouse, game.camInfo), text.MouseTouching(mouse, game.camInfo),
                        quad.MouseTouching(mouse, game.camInfo) };
                };
                bool T = true, F = false;
                Vector2 none = Vector2.Zero;
                // text is half a line tall and half "Temp String" wide; quads 32 each way
                Assert.Equal(new[] { T, T, T, T, T }, touching(none, 1, 0, Vector2.Zero));
                Assert.Equal(new[] { T, T, T, T, T }, touching(none, 1, 0, new Vector2(8, 0)));
                Assert.Equal(new[] { F, T, T, T, T }, touching(none, 1, 0, new Vector2(25, -5)));
                Assert.Equal(new[] { F, T, T, F, F }, touching(none, 1, 0, new Vector2(0, 40)));
                Assert.Equal(new[] { F, F, T, F, F }, touching(none, 1, 0, new Vector2(-45, 45)));
                Assert.Equal(new[] { F, F, F, F, F }, touching(none, 1, 0, new Vector2(-120, 90)));
                // turned: the corner of the unturned box is outside, a point along the turn inside
                Assert.Equal(new[] { F, F, F, F, F }, touching(none, 1, 0.6f, new Vector2(52, 52)));
                Assert.Equal(new[] { F, T, T, T, T }, touching(none, 1, 0.3f, new Vector2(20, 3)));
                // panned and zoomed, the same shapes under the mouse are found
                Vector2 pan = new Vector2(100, -50);
                Assert.Equal(new[] { T, T, T, T, T }, touching(pan, 2, 0, Vector2.Zero));
                Assert.Equal(new[] { F, T, T, T, F }, touching(pan, 2, 0, new Vector2(40, 0)));
                Assert.Equal(new[] { F, F, F, F, F }, touching(pan, 2, 0, new Vector2(-120, 90)));
                Assert.Equal(new[] { T, T, T, T, T }, touching(pan, 0.5f, 0.3f, new Vector2(3, 0)));
                // a quad just inside its drawn edge at zoom 1.6, just outside at 0.7
                Assert.True(touching(pan, 1.6f, 0, new Vector2(-30, 0))[4]);
                Assert.False(touching(pan, 0.7f, 0, new Vector2(-40, 0))[4]);
                // the mouse moved away from the origin finds the shapes under it there
                game.mouseWorldPos = new Vector2(60, -30);
                Assert.Equal(new[] { T, T, T, T, T }, touching(pan, 2, 0, Vector2.Zero));
                Assert.Equal(new[] { F, F, F, F, F }, touching(pan, 2, 0, new Vector2(-120, 90)));
                // circles mirrored (negative scale, as under a flipped joint) are found as well
                circle.Scale = oneCircle.Scale = new Vector2(-1, 1);
                Assert.True(touching(pan, 2, 0, new Vector2(40, 0))[1]);

                // hidden shapes are not picked
                joint.DrawOn = false;
                circle.DrawOn = false;
                rect.DrawOn = false;
                text.DrawOn = false;
                quad.DrawOn = false;
                Assert.False(joint.MouseTouching(mouse, game.camInfo) || circle.MouseTouching(mouse, game.camInfo) ||
                    rect.MouseTouching(mouse, game.camInfo) || text.MouseTouching(mouse, game.camInfo) ||
                    quad.MouseTouching(mouse, game.camInfo));
            }
            finally
            {
                game.mouseWorldPos = Vector2.Zero;
                game.camInfo.Pos = oldCamPos;
                game.camInfo.Zoom = oldZoom;
                Directory.Delete(Path.GetDirectoryName(png), true);
            }
        });
    }
}
