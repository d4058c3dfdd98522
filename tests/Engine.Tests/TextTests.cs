/*
 * Checks that text labels in a TextGroup draw where their bound joint puts them, and that they
 * survive saving, loading and copying into a second DrawScene. Each test draws off screen through
 * DrawScene.Render and measures the result with DrawScene.Box, so positions are checked in window
 * pixels rather than read from node fields. The font sits in the static LowGame.fonts table, so it
 * is shared by every test in the process.
 */
using System;
using Microsoft.Xna.Framework;

public class TextTests
{
    /// <summary>
    /// The shipped font in slot 0, and a group holding a green "IIII" at (100, 50) bound to j1
    /// and an unbound label at (-150, -60).
    /// </summary>
    static TextGroup Labels(LowGame game, DrawScene scene)
    {
        // The font slot is static, so only the first test to get here adds the font and the rest
        // reuse it.
        if (LowGame.fonts[0] == null)
        {
            game.AddFont("Font");
        }
        TextGroup group = scene.Add(new TextGroup("text"));
        TextNode label = group.AddTextNode(new Vector2(100, 50));
        label.MainText = "IIII";
        label.Tint = new Vector3(0, 1, 0);
        // j1 sits at (100, 0), unturned and unscaled, when the label is bound, so binding should
        // not move it.
        label.Bind(scene.j1);
        group.AddTextNode(new Vector2(-150, -60)).MainText = "free label";
        return group;
    }

    [Fact]
    public void LabelBoundToAJointIsDrawnWithTheShippedFontWhereTheJointPutsIt()
    {
        GameHost.Run(game =>
        {
            DrawScene scene = new DrawScene(game, Vector2.Zero);
            if (LowGame.fonts[0] == null)
            {
                game.AddFont("Font");
            }
            TextGroup group = scene.Add(new TextGroup("text"));
            TextNode label = group.AddTextNode(new Vector2(100, 50));
            label.MainText = "IIII";
            CamInfo cam = new CamInfo();
            // Lit accepts any bright channel on the black clear, so the box covers the glyphs
            // whatever their tint.
            Func<Rectangle> drawn = () => DrawScene.Box(game, DrawScene.Render(game, () => group.Draw(game.graphics, cam)), DrawScene.Lit);
            Rectangle unbound = drawn();
            // Only the centre is tested; the size is the box's own, because glyph size depends on
            // the font.
            DrawScene.AssertAt(game, unbound, new Vector2(100, 50), cam, unbound.Width, unbound.Height);

            label.Bind(scene.j1);
            Assert.Equal(unbound, drawn());
            scene.j1.DrawOn = false;
            // A hidden joint hides the labels bound to it, so no pixel is lit.
            Assert.Equal(Rectangle.Empty, drawn());
            scene.j1.DrawOn = true;
            scene.j1.Pos = new Vector2(100, 100);
            scene.Pose();
            // A move of +100 in world y shows as 100 pixels up, so the default camera maps one
            // unit to one pixel with y flipped.
            Assert.Equal(new Rectangle(unbound.X, unbound.Y - 100, unbound.Width, unbound.Height), drawn());

            // Turned a quarter and scaled twice: the label turns and grows about j1, now at (0, 100).
            scene.j1.Angle = MathHelper.PiOver2;
            scene.j1.Scale = new Vector2(2, 2);
            scene.Pose();
            // The label's offset from j1, (0, -50), turned and doubled becomes (-100, 0), putting
            // it at (0, 100); the width and height swap and double.
            DrawScene.AssertAt(game, drawn(), new Vector2(0, 100), cam, 2 * unbound.Height, 2 * unbound.Width, 3);

            // Bound again while j1 is turned and doubled, it stays where it is.
            Rectangle turned = drawn();
            label.Unbind();
            label.Bind(scene.j1);
            // Rebinding records the joint's current turn and scale, so the label does not jump.
            Assert.Equal(turned, drawn());
        });
    }

    [Fact]
    public void SavedLabelsLoadBoundWithTheirTextAndDrawTheSame()
    {
        GameHost.Run(game =>
        {
            DrawScene scene = new DrawScene(game, Vector2.Zero);
            TextGroup group = Labels(game, scene);
            CamInfo cam = new CamInfo();
            TextGroup loaded = scene.Add(new TextGroup("loaded"));
            // Saved while j1 is hidden, the bound label keeps its own flag and shows with j1 again.
            scene.j1.DrawOn = false;
            // The load happens while j1 is hidden, and j1 is shown again before anything is drawn.
            loaded.Load(scene.SaveAndRead(group), scene.fileVersion, null, null);
            scene.j1.DrawOn = true;

            scene.j1.Pos = new Vector2(60, 90);
            scene.j1.Angle = 0.4f;
            scene.Pose();
            Assert.Equal(DrawScene.Render(game, () => group.Draw(game.graphics, cam)), DrawScene.Render(game, () => loaded.Draw(game.graphics, cam)));
            TextNode a = group.TextStart, b = loaded.TextStart;
            // Checking b.Next for null turns a missing second label into a failed assertion
            // instead of an exception.
            Assert.Equal(new[] { "IIII", "free label" }, new[] { b.MainText, b.Next == null ? null : ((TextNode)b.Next).MainText });
            Assert.Equal(scene.j1, b.BindJoint);
            Assert.Null(b.Next.BindJoint);
            Assert.Equal(new[] { a.HalfSize, a.Next.HalfSize }, new[] { b.HalfSize, b.Next.HalfSize });
        });
    }

    [Fact]
    public void CopiedGroupKeepsEveryLabelAndBindsToTheJointsOfItsOwnScene()
    {
        GameHost.Run(game =>
        {
            DrawScene scene = new DrawScene(game, Vector2.Zero);
            TextGroup loaded = scene.Add(new TextGroup("loaded"));
            loaded.Load(scene.SaveAndRead(Labels(game, scene)), scene.fileVersion, null, null);
            CamInfo cam = new CamInfo();
            // Only the first node, the bound label, is drawn, so the box below measures that label
            // alone.
            Color[] source = DrawScene.Render(game, () => loaded.TextStart.Draw(game.graphics, cam));

            // A second instance of the same art, its skeleton 200 to the left.
            DrawScene other = new DrawScene(game, new Vector2(-200, 0));
            TextGroup copy = other.Add(new TextGroup("copy"));
            // The copy's bound label takes other.j1, the joint of its own scene, not the source's
            // j1.
            copy.Copy(loaded);

            Assert.Equal(other.j1, copy.TextStart.BindJoint);
            Assert.Equal("free label", ((TextNode)copy.TextStart.Next).MainText);
            Assert.Equal(loaded.TextStart.HalfSize, copy.TextStart.HalfSize);
            Rectangle was = DrawScene.Box(game, source, DrawScene.Lit);
            Color[] copied = DrawScene.Render(game, () => copy.TextStart.Draw(game.graphics, cam));
            Rectangle box = DrawScene.Box(game, copied, DrawScene.Lit);
            // other's j0 is at (-200, 0), so its j1 and the bound label sit 200 pixels further
            // left.
            Assert.Equal(new Rectangle(was.X - 200, was.Y, was.Width, was.Height), box);
            // in its source's green
            Assert.Equal(box, DrawScene.Box(game, copied, c => c.G > 100 && c.R < 50 && c.B < 50));
            TextGroup again = other.Add(new TextGroup("again"));
            again.Load(other.SaveAndRead(copy), other.fileVersion, null, null);
            Assert.Equal(DrawScene.Render(game, () => copy.Draw(game.graphics, cam)), DrawScene.Render(game, () => again.Draw(game.graphics, cam)));
        });
    }
}
