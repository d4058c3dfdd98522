/*
 * Tests on the shared test game: it runs frames, loads a font, stores the game time, tells a new
 * key press from a held one, and handles a failed ASSERT by throwing and logging.
 */
using System;
using System.IO;
using System.Reflection;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Input;

public class HostTests
{
    [Fact]
    public void LowGameRunsFramesAndLoadsTheShippedFont()
    {
        GameHost.Run(game =>
        {
            // The font count is static and shared by every test, so it is checked against its
            // value before this test.
            int before = LowGame.currentFontMax;
            GameHost.Frames(game, 3);
            game.AddFont("Font");
            Assert.Equal(before + 1, LowGame.currentFontMax);
            Assert.True(LowGame.fonts[before].MeasureString("Low") > 0);
            Assert.NotNull(LowGame.spriteBatch);
            Assert.NotNull(game.debugDraw);
            // The stored time is the whole time run, past the first second.
            typeof(LowGame).GetMethod("Update", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(game,
                new object[] { new GameTime(TimeSpan.FromMilliseconds(2500), TimeSpan.FromMilliseconds(16)) });
            // Update is not public, so it is invoked through reflection with a total time of 2500
            // ms.
            Assert.Equal(2500, LowGame.currentTimeMs);
        });
    }

    [Fact]
    public void NewKeyPressedIsTrueOnlyOnTheFirstFrameOfAPress()
    {
        GameHost.Run(game =>
        {
            game.oldPressedKeys = new Keys[0];
            game.pressedKeys = new[] { Keys.A };
            Assert.True(game.NewKeyPressed(Keys.A));
            Assert.False(game.NewKeyPressed(Keys.B));
            game.oldPressedKeys = game.pressedKeys;
            Assert.False(game.NewKeyPressed(Keys.A));
        });
    }

    [Fact]
    public void FailingAssertThrowsItsMessageAndLogsIt()
    {
        string log = Path.Combine(Path.GetTempPath(), "low_errors_" + Guid.NewGuid() + ".txt");
        // Set before Run, so the failing ASSERT writes its message to this file.
        LowGame.errorFilePathName = log;
        GameHost.Run(game =>
        {
            Skeleton skel = new Skeleton("skel");
            Exception e = Assert.ThrowsAny<Exception>(() => skel.ASSERT(false, "broken joint"));
            Assert.StartsWith("broken joint", e.Message);
        });
        // Run returns only after the body has finished, so the log can be read here.
        Assert.Contains("broken joint", File.ReadAllText(log));
        File.Delete(log);
    }
}
