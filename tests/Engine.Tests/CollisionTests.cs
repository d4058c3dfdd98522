using System;
using System.IO;
using Microsoft.Xna.Framework;

public class CollisionTests
{
    class CollScene : Scene
    {
        public Skeleton skel;
        public CollScene(LowGame game) : base(game, "scene") { }
        public override void FindJoint(int id, ref AnimNode joint)
        {
            AnimNode.RecursiveFindNodeById(skel.JointStart, id, ref joint);
        }
    }

    [Fact]
    public void Explore()
    {
        GameHost.Run(game =>
        {
            CollScene scene = new CollScene(game);
            Skeleton skel = new Skeleton("skel");
            scene.skel = skel;
            scene.Child = skel;
            Joint a = skel.AddJoint(scene, new Vector2(100, 0));
            Joint b = skel.AddJoint(scene, new Vector2(200, 0));
            skel.UpdateTreeEditor(0, 0, 0);
            Console.WriteLine($"a {a.drawInfo.pos} {a.drawInfo.angle} {a.drawInfo.scale} b {b.drawInfo.pos} {b.Pos}");
            a.Angle = MathHelp.C_HALFPI;
            skel.UpdateTreeEditor(0, 0, 0);
            Console.WriteLine($"a {a.drawInfo.pos} {a.drawInfo.angle} {a.drawInfo.scale} b {b.drawInfo.pos} {b.Pos}");
            a.Angle = 0; a.Scale = new Vector2(-1, 1);
            skel.UpdateTreeEditor(0, 0, 0);
            Console.WriteLine($"a {a.drawInfo.pos} {a.drawInfo.angle} {a.drawInfo.scale} b {b.drawInfo.pos} {b.Pos}");
            CollGroup g = new CollGroup("coll");
            scene.Child = g;
            CollNode n = g.AddColl(new Vector2(0, 0));
            CollHit hit = new CollHit();
            try { n.LineColl(new Vector2(-100, 0), new Vector2(100, 0), true, hit); } catch (Exception e) { Console.WriteLine("LineColl " + e.GetType()); }
        });
    }
}
