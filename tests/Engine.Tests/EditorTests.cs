using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;

/// <summary>
/// E9, the level editor's pieces the engine holds: outliner boxes, hot-key buttons, the message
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
    static Color[] Render(LowGame game, Action draw, string savePng = null)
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
            if (savePng != null)
            {
                using (FileStream fs = File.Create(savePng))
                {
                    target.SaveAsPng(fs, target.Width, target.Height);
                }
            }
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

            // a middle child, the first child, then an insert beside the gap, then the last child
            b.Delete();
            AssertBoxesMirror(scene);
            f.Delete();
            Assert.Same(g, a.StartChild);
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
        });
    }
    /// <summary>
    /// Saves skel and loads it into a new skeleton under a scene, handing onCallback to Load as
    /// the editor does.
    /// </summary>
    static Skeleton SaveAndLoad(LowGame game, Skeleton skel, TBox.ONCallback onCallback)
    {
        string file = Path.Combine(Path.GetTempPath(), "h7_skel_" + Guid.NewGuid() + ".txt");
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

            // collapsed: the child row is gone, and an inactive box takes no click
            root.nodeBox.Expander.ON = false;
            Click(mouse, childRow);
            Assert.False(outliner.Update(mouse));
            root.nodeBox.Active = false;
            Click(mouse, rootRow);
            Assert.False(outliner.Update(mouse));
            Assert.Equal(2, called.Count);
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
            Color[] pixels = Render(game, () => scene.nodeBox.Draw(game.graphics, null), "/tmp/h7-outliner.png");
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
}
