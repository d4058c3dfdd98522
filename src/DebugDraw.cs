using System;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;

/// <summary>
/// Lines drawn at once with a BasicEffect. World shapes go through the game's camera the way quads
/// do: a point p lands at (p + camInfo.Pos) * camInfo.Zoom pixels from the viewport centre, +Y up.
/// Screen shapes are in those centred pixels with no camera. Colours are RGB.
/// </summary>
public class DebugDraw
{
    /// <summary>
    /// The space argument of DrawRectInternal: screen ignores the camera, world applies it.
    /// </summary>
    public const int SPACE_SCREEN = 0;
    public const int SPACE_WORLD = 2;

    static int circleSegments = 32;

    private LowGame game;
    private BasicEffect effect = null;
    private VertexPositionColor[] verts = new VertexPositionColor[4 * circleSegments];

    public DebugDraw(LowGame newGame)
    {
        game = newGame;
    }

    public void DrawLine(Vector2 a, Vector2 b, Vector3 color)
    {
        SetLine(0, a, b, color);
        DrawLines(1, SPACE_WORLD);
    }

    public void DrawCircle(Vector2 centre, float radius, Vector3 color)
    {
        DrawArcInternal(centre, 0, 2 * Math.PI, radius, color, circleSegments);
    }

    /// <summary>
    /// Counter-clockwise from startAng to endAng, in radians.
    /// </summary>
    public void DrawArc(Vector2 centre, double startAng, double endAng, float radius, Vector3 color)
    {
        int segments = (int)Math.Ceiling(Math.Abs(endAng - startAng) / (2 * Math.PI) * circleSegments);
        segments = Math.Max(1, Math.Min(segments, 2 * circleSegments));
        DrawArcInternal(centre, startAng, endAng, radius, color, segments);
    }

    public void DrawRect(Vector2 centre, float halfW, float halfH, float angle, Vector3 color)
    {
        DrawRectInternal(centre, halfW, halfH, angle, color, SPACE_WORLD);
    }

    /// <summary>
    /// A rectangle turned counter-clockwise by angle about its centre.
    /// </summary>
    public void DrawRectInternal(Vector2 centre, float halfW, float halfH, float angle, Vector3 color, int space)
    {
        Vector2 topRight = MathHelp.RotateVector(new Vector2(halfW, halfH), angle);
        Vector2 bottomRight = MathHelp.RotateVector(new Vector2(halfW, -halfH), angle);
        SetQuad(centre + topRight, centre + bottomRight, centre - topRight, centre - bottomRight, color);
        DrawLines(4, space);
    }

    /// <summary>
    /// Centred pixels, no camera; halfW and halfH as in DrawRect.
    /// </summary>
    public void DrawScreenRect(Vector2 centre, float halfW, float halfH, float angle, Vector3 color)
    {
        DrawRectInternal(centre, halfW, halfH, angle, color, SPACE_SCREEN);
    }

    /// <summary>
    /// The axis-aligned rectangle with opposite corners a and b, in centred pixels, no camera.
    /// </summary>
    public void DrawScreenRect(Vector2 a, Vector2 b, Vector3 color)
    {
        SetQuad(a, new Vector2(b.X, a.Y), b, new Vector2(a.X, b.Y), color);
        DrawLines(4, SPACE_SCREEN);
    }

    private void DrawArcInternal(Vector2 centre, double startAng, double endAng, float radius, Vector3 color, int segments)
    {
        double step = (endAng - startAng) / segments;
        Vector2 last = centre + radius * MathHelp.AngToVector((float)startAng);
        for (int i = 1; i <= segments; i++)
        {
            Vector2 point = centre + radius * MathHelp.AngToVector((float)(startAng + i * step));
            SetLine(i - 1, last, point, color);
            last = point;
        }
        DrawLines(segments, SPACE_WORLD);
    }

    private void SetQuad(Vector2 a, Vector2 b, Vector2 c, Vector2 d, Vector3 color)
    {
        SetLine(0, a, b, color);
        SetLine(1, b, c, color);
        SetLine(2, c, d, color);
        SetLine(3, d, a, color);
    }

    private void SetLine(int line, Vector2 a, Vector2 b, Vector3 color)
    {
        Color useColor = new Color(color);
        verts[2 * line] = new VertexPositionColor(new Vector3(a, 0), useColor);
        verts[2 * line + 1] = new VertexPositionColor(new Vector3(b, 0), useColor);
    }

    private void DrawLines(int lineCount, int space)
    {
        GraphicsDevice device = game.GraphicsDevice;
        if (effect == null || effect.GraphicsDevice != device)
        {
            effect = new BasicEffect(device);
            effect.VertexColorEnabled = true;
        }

        Viewport viewport = device.Viewport;
        effect.World = Matrix.Identity;
        if (space == SPACE_SCREEN)
        {
            effect.View = Matrix.Identity;
        }
        else
        {
            CamInfo camInfo = game.camInfo;
            effect.View = Matrix.CreateTranslation(camInfo.Pos.X, camInfo.Pos.Y, 0) *
                Matrix.CreateScale(camInfo.Zoom, camInfo.Zoom, 1);
        }
        effect.Projection = Matrix.CreateOrthographicOffCenter(-0.5f * viewport.Width, 0.5f * viewport.Width,
            -0.5f * viewport.Height, 0.5f * viewport.Height, -1, 1);

        device.BlendState = BlendState.Opaque;
        device.DepthStencilState = DepthStencilState.None;
        device.RasterizerState = RasterizerState.CullNone;
        effect.CurrentTechnique.Passes[0].Apply();
        device.DrawUserPrimitives(PrimitiveType.LineList, verts, 0, lineCount);
    }
}
