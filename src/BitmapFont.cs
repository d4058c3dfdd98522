using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;

/// <summary>
/// A SpriteFont drawn through a SpriteBatch of its own. Each call begins and ends that batch, so
/// it draws at once whether or not LowGame.spriteBatch is begun. Positions are window pixels.
/// </summary>
public class BitmapFont
{
    static SpriteBatch spriteBatch = null;
    static Vector2 shadowOfs = new Vector2(1, 1);

    private SpriteFont font;

    public BitmapFont(SpriteFont newFont)
    {
        font = newFont;
    }

    /// <summary>
    /// Makes the shared batch once per graphics device.
    /// </summary>
    public static void InitSpriteBatch(GraphicsDevice device)
    {
        if (spriteBatch == null || spriteBatch.GraphicsDevice != device)
        {
            spriteBatch = new SpriteBatch(device);
        }
    }

    public float LineHeight
    {
        get { return font.LineSpacing; }
    }

    /// <summary>
    /// Width in pixels at scale 1.
    /// </summary>
    public float MeasureString(string text)
    {
        return font.MeasureString(text).X;
    }

    public Vector2 MeasureStringSizes(string text)
    {
        return font.MeasureString(text);
    }

    public void DrawString(string text, Vector2 pos, Color color, float rotation, float scale, Vector2 origin)
    {
        spriteBatch.Begin(SpriteSortMode.Deferred, BlendState.AlphaBlend);
        spriteBatch.DrawString(font, text, pos, Color.FromNonPremultiplied(color.ToVector4()), rotation, origin, scale, SpriteEffects.None, 0);
        spriteBatch.End();
    }

    /// <summary>
    /// A black copy one pixel down and right, then the text.
    /// </summary>
    public void DrawStringShadowed(string text, Vector2 pos, Color color, float rotation, float scale, Vector2 origin)
    {
        Color shadow = Color.FromNonPremultiplied(new Vector4(0, 0, 0, color.A / 255.0f));
        spriteBatch.Begin(SpriteSortMode.Deferred, BlendState.AlphaBlend);
        spriteBatch.DrawString(font, text, pos + shadowOfs, shadow, rotation, origin, scale, SpriteEffects.None, 0);
        spriteBatch.DrawString(font, text, pos, Color.FromNonPremultiplied(color.ToVector4()), rotation, origin, scale, SpriteEffects.None, 0);
        spriteBatch.End();
    }
}
