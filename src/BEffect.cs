using System;
using System.IO;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Content;
using Microsoft.Xna.Framework.Graphics;

/// <summary>
/// A square, plain white or textured, tinted by color. Pos and HalfSize are pixels from the
/// viewport centre, +Y up; Draw puts the centre at (Pos + camOfs) * zoom, as quads apply the
/// camera. It draws at once through a SpriteBatch of its own.
/// </summary>
public class BEffect
{
    /// <summary>
    /// Set by Quad when it starts its effect pass.
    /// </summary>
    public static bool beginEffectOn = false;

    static SpriteBatch spriteBatch = null;
    static Texture2D whiteTexture = null;

    private Texture2D texture = null;
    private Vector2 pos = Vector2.Zero;
    private Vector2 halfSize = new Vector2(8, 8);
    public Vector3 color = Vector3.One;

    public Vector2 Pos
    {
        get { return pos; }
        set { pos = value; }
    }

    public Vector2 HalfSize
    {
        get { return halfSize; }
        set { halfSize = value; }
    }

    public BEffect()
    {
    }

    /// <summary>
    /// Puts back the device state quads draw with after text or other batches changed it.
    /// </summary>
    public static void ResetGraphics(GraphicsDeviceManager graphics)
    {
        GraphicsDevice device = graphics.GraphicsDevice;
        device.BlendState = BlendState.NonPremultiplied;
        device.DepthStencilState = DepthStencilState.None;
        device.RasterizerState = RasterizerState.CullNone;
        device.SamplerStates[0] = SamplerState.LinearClamp;
    }

    /// <summary>
    /// No texture name gives a plain square. A .png name is read from that file, as FileMan does
    /// without a content manager; any other name goes through contentMan. The matrices are not
    /// used: the square is placed in viewport pixels.
    /// </summary>
    public void InitGraphics(GraphicsDeviceManager graphics, ContentManager contentMan, string textureName,
        Matrix world, Matrix view, Matrix proj)
    {
        if (string.IsNullOrEmpty(textureName))
        {
            texture = null;
        }
        else if (textureName.EndsWith(".png", StringComparison.OrdinalIgnoreCase))
        {
            using (FileStream fs = File.OpenRead(textureName))
            {
                texture = Texture2D.FromStream(graphics.GraphicsDevice, fs);
            }
        }
        else
        {
            texture = contentMan.Load<Texture2D>(textureName);
        }
    }

    public void Draw(GraphicsDeviceManager graphics, Vector2 camOfs, float zoom)
    {
        GraphicsDevice device = graphics.GraphicsDevice;
        if (spriteBatch == null || spriteBatch.GraphicsDevice != device)
        {
            spriteBatch = new SpriteBatch(device);
            whiteTexture = new Texture2D(device, 1, 1);
            whiteTexture.SetData(new Color[] { Color.White });
        }

        Texture2D useTexture = texture;
        if (useTexture == null)
        {
            useTexture = whiteTexture;
        }

        Vector2 screenPos = TBox.PosToScreen(graphics, pos, camOfs, zoom);
        Vector2 drawScale = new Vector2(2 * Math.Abs(halfSize.X) * zoom / useTexture.Width,
            2 * Math.Abs(halfSize.Y) * zoom / useTexture.Height);
        Vector2 origin = new Vector2(0.5f * useTexture.Width, 0.5f * useTexture.Height);

        spriteBatch.Begin(SpriteSortMode.Deferred, BlendState.NonPremultiplied);
        spriteBatch.Draw(useTexture, screenPos, null, new Color(color), 0, origin, drawScale, SpriteEffects.None, 0);
        spriteBatch.End();
    }
}
