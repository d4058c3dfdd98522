using System;
using System.Collections.Generic;
using System.Reflection;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Input;

public class InputTests
{
    /// <summary>
    /// Makes Keyboard.GetState() report exactly these keys as down. RunOneFrame pumps no SDL
    /// events, so the test feeds MonoGame's own key list, the one its SDL key events fill.
    /// </summary>
    internal static void HoldKeys(params Keys[] keys)
    {
        FieldInfo f = typeof(Keyboard).GetField("_keys", BindingFlags.NonPublic | BindingFlags.Static);
        List<Keys> down = (List<Keys>)f.GetValue(null);
        down.Clear();
        down.AddRange(keys);
    }

    static GamePadState Pad(Vector2 leftStick, float rightTrigger, GamePadDPad dpad, Buttons buttons = 0)
    {
        return new GamePadState(new GamePadThumbSticks(leftStick, Vector2.Zero),
            new GamePadTriggers(0f, rightTrigger), new GamePadButtons(buttons), dpad);
    }

    static GameTime Elapsed(double ms)
    {
        return new GameTime(TimeSpan.Zero, TimeSpan.FromMilliseconds(ms));
    }

    [Fact]
    public void ControlsTakeAPadStateAndAnotherControls()
    {
        GamePadDPad upLeft = new GamePadDPad(ButtonState.Pressed, ButtonState.Released,
            ButtonState.Pressed, ButtonState.Released);
        Controls pad = new Controls();
        pad.Set(Pad(new Vector2(0.6f, 0.8f), 0.5f, upLeft, Buttons.A | Buttons.Start));

        Controls copy = new Controls();
        copy.Set(pad);
        foreach (Controls c in new[] { pad, copy })
        {
            Assert.Equal(ButtonState.Pressed, c.ButtonA);
            Assert.Equal(ButtonState.Pressed, c.ButtonStart);
            Assert.Equal(ButtonState.Released, c.ButtonB);
            Assert.Equal(new Vector2(0.6f, 0.8f), c.LeftStick.Dir);
            Assert.Equal(1f, c.LeftStick.Mag, 5);
            Assert.Equal(0.5f, c.RightTrigger);
            // A diagonal d-pad is normalized, so it is not faster than a straight one.
            Assert.Equal(1f, c.DPad.Mag);
            Assert.Equal(-0.7071f, c.DPad.Dir.X, 3);
            Assert.Equal(0.7071f, c.DPad.Dir.Y, 3);
            Assert.False(c.UsesKeyboardControls);
        }
    }

    [Fact]
    public void ControlsFollowAKeyboardMap()
    {
        KeyboardControls map = new KeyboardControls(Keys.Space, Keys.X, Keys.C, Keys.V,
            Keys.Q, Keys.E, Keys.Escape, Keys.Enter, Keys.Z, Keys.R, Keys.F, Keys.G,
            Keys.Up, Keys.Down, Keys.Left, Keys.Right);
        GameHost.Run(game =>
        {
            try
            {
                Controls c = new Controls();
                Controls old = new Controls();
                c.Set(Pad(new Vector2(0.6f, 0.8f), 0f, new GamePadDPad()));
                HoldKeys(Keys.Space, Keys.R, Keys.F, Keys.Left, Keys.Right, Keys.Up);
                c.Set(map, 1, game.graphics);
                Assert.True(c.UsesKeyboardControls);
                // The mouse, its button up, drives the left stick: the pad's old stick is gone.
                Assert.Equal(0f, c.LeftStick.Mag);
                Assert.Equal(ButtonState.Pressed, c.ButtonA);
                Assert.Equal(ButtonState.Released, c.ButtonStart);
                Assert.Equal(ButtonState.Pressed, c.ButtonLeftStick);
                Assert.Equal(1f, c.RightTrigger);
                Assert.Equal(0f, c.LeftTrigger);
                // Left wins over Right, and the diagonal is normalized.
                Assert.Equal(-0.7071f, c.DPad.Dir.X, 3);
                Assert.Equal(0.7071f, c.DPad.Dir.Y, 3);

                // A game keeps last frame's copy: the press edge shows on the first frame only.
                Assert.True(LowGame.ButtonPressed(c.ButtonA, old.ButtonA));
                old.Set(c);
                c.Set(map, 1, game.graphics);
                Assert.False(LowGame.ButtonPressed(c.ButtonA, old.ButtonA));
                Assert.Equal(ButtonState.Pressed, c.ButtonA);
                HoldKeys();
                old.Set(c);
                c.Set(map, 1, game.graphics);
                Assert.True(LowGame.ButtonReleased(c.ButtonA, old.ButtonA));
                Assert.Equal(0f, c.DPad.Mag);
            }
            finally
            {
                HoldKeys();
            }
        });
    }

    [Fact]
    public void PadEdgesAreTrueOnlyOnTheFirstFrameOfAPress()
    {
        GamePadState up = Pad(Vector2.Zero, 0.2f, new GamePadDPad());
        GamePadState down = Pad(Vector2.Zero, 0.3f, new GamePadDPad(), Buttons.X);
        Assert.True(Controls.PadButtonPressed(down, up, Buttons.X));
        Assert.False(Controls.PadButtonPressed(down, down, Buttons.X));
        Assert.True(Controls.PadButtonDown(down, Buttons.X));
        // Triggers count as down only above 0.25.
        Assert.True(Controls.PadButtonPressed(down, up, Buttons.RightTrigger));
        Assert.False(Controls.PadButtonPressed(down, down, Buttons.RightTrigger));
        Assert.False(Controls.PadButtonDown(up, Buttons.RightTrigger));
        // A disconnected pad never reads as pressed.
        Assert.False(Controls.PadButtonDown(GamePadState.Default, Buttons.X));
        Assert.False(Controls.PadButtonPressed(GamePadState.Default, up, Buttons.X));
    }

    [Fact]
    public void VibrationStopsAfterItsTime()
    {
        // The motor level last sent to the pad; StopVibration sends and keeps 0.
        FieldInfo motor = typeof(Controls).GetField("oldLeftMotor", BindingFlags.NonPublic | BindingFlags.Instance);
        FrameTime time = new FrameTime();
        time.Update(Elapsed(60));
        GameHost.Run(game =>
        {
            Controls c = new Controls();
            c.SetVibration(1f, 0.5f, 100f);
            c.Update(time);
            Assert.Equal(1f, (float)motor.GetValue(c));
            c.Update(time);
            Assert.Equal(0f, (float)motor.GetValue(c));

            // A time of 0 never counts down: it lasts until stopped.
            c.SetVibration(1f, 0.5f, 0f);
            c.Update(time);
            c.Update(time);
            Assert.Equal(1f, (float)motor.GetValue(c));
            c.StopVibration();
            Assert.Equal(0f, (float)motor.GetValue(c));
        });
    }

    [Fact]
    public void FrameTimePausesStepsAndSlowsTime()
    {
        FrameTime t = new FrameTime();
        t.Update(Elapsed(20));
        Assert.Equal(20f, t.GetStep());

        // A second Pause must not save the paused 0 as the speed to go back to.
        t.Pause();
        t.Pause();
        Assert.Equal(0f, t.GetStep());
        t.Unpause();
        Assert.Equal(20f, t.GetStep());

        // Step mode holds time still until steps are granted, then runs exactly that many.
        t.EnterStepMode();
        t.Update(Elapsed(20));
        Assert.Equal(0f, t.GetStep());
        t.ProgressStepCount(2);
        t.Update(Elapsed(20));
        t.Update(Elapsed(20));
        Assert.Equal(20f, t.GetStep());
        t.Update(Elapsed(20));
        Assert.Equal(0f, t.GetStep());
        t.ExitStepMode();
        t.Update(Elapsed(20));

        // Slow motion halves the step; the hero gets 80% of the loss back; the ramp reaches real
        // time after 250 ms and clears the flags.
        t.StartSlowMo();
        Assert.Equal(10f, t.GetStep());
        Assert.Equal(18f, t.GetStepHeroMod(), 3);
        t.Update(Elapsed(100));
        Assert.Equal(0.7f, t.speedMod, 3);
        t.Update(Elapsed(100));
        t.Update(Elapsed(100));
        Assert.Equal(1f, t.speedMod);
        Assert.False(t.slowMoActive);
        t.StartSuperSlowMo();
        Assert.Equal(0.01f * 40f, t.GetStepHeroMod(), 3);

        // Whole elapsed time counts, beyond one second and below one millisecond; steps are capped.
        t.Reset();
        float before = t.totalSeconds;
        t.Update(Elapsed(1500));
        Assert.Equal(1.5f, t.totalSeconds - before, 3);
        Assert.Equal(1500f, t.GetStepNoMod());
        Assert.Equal(100f, t.GetStep());
        t.Update(Elapsed(1000.0 / 60.0));
        Assert.Equal(16.667f, t.GetStepNoMod(), 3);
    }
}
