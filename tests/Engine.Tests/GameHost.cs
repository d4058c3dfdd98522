using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;
using Microsoft.Xna.Framework;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// The editor's side of LowGame that tests stand in for: where its mouse points in the world, and
/// the scenes it is asked to save.
/// </summary>
public class TestGame : LowGame
{
    public Vector2 mouseWorldPos = Vector2.Zero;
    public List<string> savedScenes = new List<string>();

    public override Vector2 MouseScreenPos()
    {
        return mouseWorldPos;
    }

    public override void SaveSceneOnly(string fnamePath)
    {
        savedScenes.Add(fnamePath);
    }
}

/// <summary>
/// One LowGame in a real MonoGame window for the whole test run, owned by one thread: its GL
/// context lives there, so every test hands its body to that thread through Run.
/// </summary>
public static class GameHost
{
    static TestGame game;
    static readonly BlockingCollection<Action> work = new BlockingCollection<Action>();

    static GameHost()
    {
        Thread thread = new Thread(() =>
        {
            foreach (Action a in work.GetConsumingEnumerable())
            {
                a();
            }
        });
        thread.IsBackground = true;
        thread.Start();
    }

    /// <summary>
    /// Runs body on the game's thread with the game made and one frame run, and rethrows what
    /// it throws.
    /// </summary>
    public static void Run(Action<TestGame> body)
    {
        Exception error = null;
        using (ManualResetEventSlim done = new ManualResetEventSlim())
        {
            work.Add(() =>
            {
                try
                {
                    if (game == null)
                    {
                        game = new TestGame();
                        game.RunOneFrame();
                    }
                    body(game);
                }
                catch (Exception e)
                {
                    error = e;
                }
                done.Set();
            });
            done.Wait();
        }
        if (error != null)
        {
            System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(error).Throw();
        }
    }

    /// <summary>
    /// Runs the game's Update and Draw count times; call from inside Run.
    /// </summary>
    public static void Frames(LowGame g, int count)
    {
        for (int i = 0; i < count; i++)
        {
            g.RunOneFrame();
        }
    }
}
