using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;

/// <summary>
/// The editor's text box and button, in window pixels (pos is the top left corner, +Y down). Boxes
/// link into a tree with Next and Child, kept in step with the AnimNode tree. A root box (no
/// parent, no prev) lays the tree out as an outliner: siblings one under another, children
/// indented below their parent while it is expanded. Update and Draw walk Next, and Child when
/// expanded. A null font or square is not drawn.
/// </summary>
public class TBox
{
    public delegate void ONCallback(TBox box);

    public static Vector3 buttonColor = new Vector3(0.25f, 0.3f, 0.45f);
    static Vector3 textColor = Vector3.One;
    static Vector3 hiddenTextColor = new Vector3(0.5f, 0.5f, 0.5f);
    static float pad = 3;
    static float indent = 16;
    static float gap = 1;
    static float noFontSize = 12;

    /// <summary>
    /// Called after a click has toggled ON.
    /// </summary>
    public ONCallback onCallback = null;

    protected BitmapFont font;
    protected BEffect square;
    protected string text;
    protected Vector2 pos;
    protected Vector3 color;
    /// <summary>
    /// An autoExpand box has an Expander, the small box beside it whose ON shows its children.
    /// </summary>
    protected bool autoExpand = false;

    private bool on = false;
    private bool active = true;
    private bool objHidden = false;

    private TBox next = null;
    private TBox prev = null;
    private TBox child = null;
    private TBox parent = null;
    private TBox expander = null;

    public TBox(string newText, Vector2 newPos, Vector3 newColor, BitmapFont newFont, BEffect newSquare)
    {
        text = newText;
        pos = newPos;
        color = newColor;
        font = newFont;
        square = newSquare;
    }

    public string Text
    {
        get { return text; }
        set { text = value; }
    }

    /// <summary>
    /// Setting ON does not call onCallback; only a click does.
    /// </summary>
    public bool ON
    {
        get { return on; }
        set { on = value; }
    }

    /// <summary>
    /// An inactive box, with its children, is not laid out, clicked or drawn.
    /// </summary>
    public bool Active
    {
        get { return active; }
        set { active = value; }
    }

    /// <summary>
    /// The object behind the box is hidden; the text is drawn grey.
    /// </summary>
    public bool ObjHidden
    {
        get { return objHidden; }
        set { objHidden = value; }
    }

    /// <summary>
    /// Null unless autoExpand. Made on first use, so a loaded expand state can be set before the
    /// children are linked; it is shown only while the box has a child.
    /// </summary>
    public TBox Expander
    {
        get
        {
            if (expander == null && autoExpand)
            {
                expander = new TBox("+", pos, color, font, square);
            }
            return expander;
        }
    }

    private bool Expanded
    {
        get { return Expander == null || expander.ON; }
    }

    /// <summary>
    /// Replaces the next sibling; value and the siblings after it take this box's parent.
    /// </summary>
    public TBox Next
    {
        get { return next; }
        set
        {
            next = value;
            if (value != null)
            {
                value.prev = this;
                SetParentChain(value, parent);
            }
        }
    }

    /// <summary>
    /// Replaces the first child; value and its siblings take this box as parent.
    /// </summary>
    public TBox Child
    {
        get { return child; }
        set
        {
            child = value;
            if (value != null)
            {
                value.prev = null;
                SetParentChain(value, this);
            }
        }
    }

    static void SetParentChain(TBox first, TBox newParent)
    {
        for (TBox box = first; box != null; box = box.next)
        {
            box.parent = newParent;
        }
    }

    /// <summary>
    /// Appends newBox after the last sibling in this box's Next chain.
    /// </summary>
    public void SetLastNext(TBox newBox)
    {
        TBox last = this;
        while (last.next != null)
        {
            last = last.next;
        }
        last.Next = newBox;
    }

    /// <summary>
    /// Places newBox just before this box; before a first child it becomes the parent's Child.
    /// </summary>
    public void Insert(TBox newBox)
    {
        newBox.parent = parent;
        newBox.prev = prev;
        newBox.next = this;
        if (prev != null)
        {
            prev.next = newBox;
        }
        else if (parent != null)
        {
            parent.child = newBox;
        }
        prev = newBox;
    }

    /// <summary>
    /// Unlinks this box from its parent and siblings; its own children stay under it.
    /// </summary>
    public void Delete()
    {
        if (parent != null && parent.child == this)
        {
            parent.child = next;
        }
        else if (prev != null)
        {
            prev.next = next;
        }
        if (next != null)
        {
            next.prev = prev;
        }
        prev = null;
        next = null;
        parent = null;
    }

    protected Vector2 Size
    {
        get
        {
            if (font == null)
            {
                return new Vector2(noFontSize, noFontSize);
            }
            Vector2 size = font.MeasureStringSizes(text);
            if (size.Y < font.LineHeight)
            {
                size.Y = font.LineHeight;
            }
            return size + new Vector2(2 * pad, 2 * pad);
        }
    }

    protected bool Inside(Vector2 point)
    {
        Vector2 size = Size;
        return point.X >= pos.X && point.X <= pos.X + size.X && point.Y >= pos.Y && point.Y <= pos.Y + size.Y;
    }

    /// <summary>
    /// Places this box and its siblings from (x, y) down, children indented; returns the y below.
    /// </summary>
    private float Layout(float x, float y)
    {
        for (TBox box = this; box != null; box = box.next)
        {
            if (box.active)
            {
                box.pos = new Vector2(x, y);
                Vector2 size = box.Size;
                if (box.child != null && box.Expander != null)
                {
                    box.expander.pos = new Vector2(x + size.X + gap, y);
                }
                y += size.Y + gap;
                if (box.child != null && box.Expanded)
                {
                    y = box.child.Layout(x + indent, y);
                }
            }
        }
        return y;
    }

    /// <summary>
    /// A left click inside the box toggles ON and calls onCallback. Returns true if this box or one
    /// below it in the tree took a click.
    /// </summary>
    public virtual bool Update(GameMouse gameMouse)
    {
        if (parent == null && prev == null)
        {
            Layout(pos.X, pos.Y);
        }

        bool clicked = false;
        if (active)
        {
            if (gameMouse.LeftPressed() && Inside(gameMouse.pos))
            {
                on = !on;
                if (onCallback != null)
                {
                    onCallback(this);
                }
                clicked = true;
            }
            if (child != null)
            {
                // Children opened by this click are not laid out yet; they take clicks next time.
                bool expanded = Expanded;
                if (Expander != null && expander.Update(gameMouse))
                {
                    clicked = true;
                }
                if (expanded && child.Update(gameMouse))
                {
                    clicked = true;
                }
            }
        }
        if (next != null && next.Update(gameMouse))
        {
            clicked = true;
        }
        return clicked;
    }

    public virtual bool PostUpdate(GameMouse gameMouse)
    {
        return false;
    }

    /// <summary>
    /// The square in color (lighter while ON), then the text. gameMouse may be null.
    /// </summary>
    public virtual void Draw(GraphicsDeviceManager graphics, GameMouse gameMouse)
    {
        if (parent == null && prev == null)
        {
            Layout(pos.X, pos.Y);
        }

        if (active)
        {
            Vector2 size = Size;
            if (square != null)
            {
                Viewport viewport = graphics.GraphicsDevice.Viewport;
                Vector2 centre = pos + 0.5f * size;
                square.color = on ? Vector3.Lerp(color, Vector3.One, 0.5f) : color;
                square.Pos = new Vector2(centre.X - 0.5f * viewport.Width, 0.5f * viewport.Height - centre.Y);
                square.HalfSize = 0.5f * size;
                square.Draw(graphics, Vector2.Zero, 1);
            }
            if (font != null)
            {
                Color useColor = new Color(objHidden ? hiddenTextColor : textColor);
                font.DrawString(text, pos + new Vector2(pad, pad), useColor, 0, 1, Vector2.Zero);
            }
            if (child != null)
            {
                if (Expander != null)
                {
                    expander.text = expander.on ? "-" : "+";
                    expander.Draw(graphics, gameMouse);
                }
                if (Expanded)
                {
                    child.Draw(graphics, gameMouse);
                }
            }
        }
        if (next != null)
        {
            next.Draw(graphics, gameMouse);
        }
    }

    /// <summary>
    /// A world position as window pixels, as quads are drawn: (pos + camPos) * zoom from the
    /// viewport centre, +Y up in the world and down on the window.
    /// </summary>
    public static Vector2 PosToScreen(GraphicsDeviceManager graphics, Vector2 pos, Vector2 camPos, float zoom)
    {
        Viewport viewport = graphics.GraphicsDevice.Viewport;
        Vector2 centre = (pos + camPos) * zoom;
        return new Vector2(0.5f * viewport.Width + centre.X, 0.5f * viewport.Height - centre.Y);
    }
}
