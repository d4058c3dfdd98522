/*
 * Base game class that sets up shared engine resources and per-frame input for subclasses. The
 * constructor registers the first instance as staticGame, allocates one fixed-size byte buffer per
 * data kind, and initialises static tables. LoadContent then builds the sprite batch, font content
 * manager, matrices, square effect and debug drawer, which AddFont and drawing depend on. Update
 * takes new keyboard and mouse snapshots for NewKeyPressed to compare, and the virtual members
 * supply defaults that do nothing or return fixed values.
 */
using System;
using System.IO;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Content;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;

public class LowGame : Game
{
    /// <summary>
    /// Each entry indexes both byteArrays and byteArrayMaxes. MAX is the count, so a new entry must
    /// go before MAX and needs a size in byteArrayMaxes.
    /// </summary>
    public enum BYTE_ARRAYS
    {
        DRAWNODE,
        GAMEPLAY,
        ANIM,
        LEVEL,
        SUBTITLE,
        SKELETON,
        MAX
    }

    public static LowGame staticGame = null;
    public GraphicsDeviceManager graphics;
    public FileMan fileMan = null;

    static int meg = 1024 * 1024;
    /// <summary>
    /// Sizes are in enum order: LEVEL gets 2 * 1,048,576 = 2,097,152 bytes, and the rest get
    /// 1,048,576 each.
    /// </summary>
    static int[] byteArrayMaxes = 
    {
        meg, meg, meg, meg * 2, meg, meg
    };
    /// <summary>
    /// Allocated once in the constructor and handed out by the Get...ByteArray methods, so every
    /// caller shares the same buffers.
    /// </summary>
    public ByteArray[] byteArrays = null;

    public static int maxThreads = 4;
    public static int loadingThreadIndex = 3;
    public static int loadingProcessorIndex = 5;
    public static int loadingDrawThreadIndex = 1;
    public static int editorThreadIndex = 0;

    public static string contentBaseFolder = "Content";
    public static string mainGameName = "Game";
    public static ContentManager specialContentMan = null;
    public static ContentManager fontContentMan = null;

    public static bool useBasicEffect = true;
    public static SpriteBatch spriteBatch = null;
    /// <summary>
    /// volatile, so a write on one thread is seen by reads on other threads.
    /// </summary>
    public static volatile bool programExiting = false;
    public Matrix worldMatrix, viewMatrix, projectionMatrix;

    protected bool graphicsContentLoaded = false;

    public static bool isEditor = true;

    public bool isFullscreen = false;
    public bool allowFullscreenChange = true;

    public DebugDraw debugDraw;

    public Keys[] oldPressedKeys, pressedKeys;
    public GameMouse gameMouse;

    public static BEffect colorSquare;
    public static BitmapFont[] fonts;
    public static int fontMax = 24;
    public static int currentFontMax = 0;

    public bool currentFileSet = false;
    public CamInfo camInfo = new CamInfo();

    /// <summary>
    /// Camera distance along Z for the view matrix. The projection's far plane is twice this value.
    /// </summary>
    public static float viewZ = 100.0f;
    public static bool allowTBoxes = true;

    public bool startedFromLevEditor = false;

    public static int currentTimeMs = 0;

    public LowGame()
    {
        // Only the first instance becomes staticGame; later ones do not replace it.
        if (staticGame == null)
        {
            staticGame = this;
        }
        graphics = new GraphicsDeviceManager(this);
        // Starts empty rather than null, so NewKeyPressed returns false before the first Update
        // without touching oldPressedKeys, which is still null then.
        pressedKeys = new Keys[0];
        gameMouse = new GameMouse();

        fonts = new BitmapFont[fontMax];
        currentFontMax = 0;

        byteArrays = new ByteArray[(int)BYTE_ARRAYS.MAX];
        for (int i = 0; i < byteArrays.Length; i++)
        {
            byteArrays[i] = new ByteArray(byteArrayMaxes[i]);
        }

        JointSpaceInfo.InitStatics();
        CollExtents.InitStatics();
    }

    public ByteArray GetDrawNodeByteArray()
    {
        return byteArrays[(int)BYTE_ARRAYS.DRAWNODE];
    }

    public ByteArray GetGameplayByteArray()
    {
        return byteArrays[(int)BYTE_ARRAYS.GAMEPLAY];
    }

    public ByteArray GetAnimByteArray()
    {
        return byteArrays[(int)BYTE_ARRAYS.ANIM];
    }

    public ByteArray GetLevelByteArray()
    {
        return byteArrays[(int)BYTE_ARRAYS.LEVEL];
    }

    public ByteArray GetSubtitleByteArray()
    {
        return byteArrays[(int)BYTE_ARRAYS.SUBTITLE];
    }

    public ByteArray GetSkelByteArray()
    {
        return byteArrays[(int)BYTE_ARRAYS.SKELETON];
    }

    public virtual void LevEditorInit(object[] newArgs)
    {
    }

    public static void SetUpContentFolderPath(ContentManager contentMan, bool startedFromLevEditor)
    {
        if (startedFromLevEditor)
        {
            // Content is read from the main game's Debug build output, four folders up, under the
            // folder named by mainGameName.
            contentMan.RootDirectory = Path.Combine("..", "..", "..", "..", mainGameName, "bin", "x86", "Debug", "Content");
        }
        else
        {
            contentMan.RootDirectory = "Content";
        }
    }
    public TBox currentFileName;

    public static string errorFilePathName = Path.Combine("..", "..", "..", "SSDD_game_errors.doc");

    public static void SaveToErrorFile(string newError)
    {
        string dirName = Path.GetDirectoryName(errorFilePathName);

        DirectoryInfo dirInfo = new DirectoryInfo(dirName);
        // If the folder does not exist, the error is dropped and no file or folder is created.
        if (dirInfo.Exists)
        {
            // Each entry starts with two newlines and the current local time, and the error text
            // is appended after it as given.
            File.AppendAllText(errorFilePathName, "\n\n" + DateTime.Now.ToString() + "\n");
            File.AppendAllText(errorFilePathName, newError);
        }
    }

    public static void SpriteBatchBegin()
    {
        spriteBatch.Begin(SpriteSortMode.Deferred, BlendState.NonPremultiplied);
        // The batch starts in plain alpha blending, a quad's default blend.
        Quad.staticBlendMode = Blend.InverseSourceAlpha;
    }

    /// <summary>
    /// Makes what the engine draws with: the sprite batch, the font content root, the plain square
    /// and the debug lines, and the matrices handed to quads.
    /// </summary>
    protected override void LoadContent()
    {
        base.LoadContent();
        spriteBatch = new SpriteBatch(GraphicsDevice);
        fontContentMan = new ContentManager(Services, contentBaseFolder);
        Viewport viewport = GraphicsDevice.Viewport;
        worldMatrix = Matrix.Identity;
        // The camera sits at z = viewZ looking at the origin. With near 1 and far 2 * viewZ (200
        // for 100) it sees z from 99 down to -100. The orthographic size equals the viewport in
        // pixels, so one world unit covers one pixel.
        viewMatrix = Matrix.CreateLookAt(new Vector3(0, 0, viewZ), Vector3.Zero, Vector3.Up);
        projectionMatrix = Matrix.CreateOrthographic(viewport.Width, viewport.Height, 1, 2 * viewZ);
        colorSquare = new BEffect();
        colorSquare.InitGraphics(graphics, Content, null, worldMatrix, viewMatrix, projectionMatrix);
        debugDraw = new DebugDraw(this);
        graphicsContentLoaded = true;
    }

    protected override void Update(GameTime gameTime)
    {
        // A new frame: key and mouse snapshots move on, and cached rectangle corners go stale.
        oldPressedKeys = pressedKeys;
        pressedKeys = Keyboard.GetState().GetPressedKeys();
        gameMouse.Update();
        CollRectFrameInfo.currentFrame++;

        base.Update(gameTime);

        // The whole elapsed time in milliseconds, not only the 0..999 part of it.
        currentTimeMs = (int)gameTime.TotalGameTime.TotalMilliseconds;
    }

    #region fonts
    public void AddFont(string fontName)
    {
        // Fonts fill slots in order up to fontMax. Once the slots are full, the font is not loaded
        // and only a console message is written. fontContentMan is created in LoadContent, so
        // fonts can be added only after it runs.
        if (currentFontMax < fonts.Length)
        {
            BitmapFont.InitSpriteBatch(GraphicsDevice);
            SpriteFont spr = fontContentMan.Load<SpriteFont>(fontName);
            fonts[currentFontMax] = new BitmapFont(spr);
            currentFontMax++;
        }
        else
        {
            System.Console.WriteLine("ERROR: CANNOT ADD FONT: " + fontName);
        }
    }
    #endregion    

    #region input
    public static bool ButtonPressed(ButtonState bState, ButtonState oldBState)
    {
        // True only on the frame the state changes to Pressed; a held button gives false.
        return ((bState == ButtonState.Pressed) && (bState != oldBState));
    }

    public static bool ButtonReleased(ButtonState bState, ButtonState oldBState)
    {
        return ((bState == ButtonState.Released) && (bState != oldBState));
    }

    /// <summary>
    /// True when keyCheck is down now but was not down in the previous Update's snapshot. Finding
    /// the key in the old snapshot ends both loops and yields false.
    /// </summary>
    public bool NewKeyPressed(Keys keyCheck)
    {
        bool pressed = false;
        bool foundOld = false;

        if (pressedKeys.Length > 0)
        {
            for (int p = 0; p < pressedKeys.Length && !foundOld; p++)
            {
                if (pressedKeys[p] == keyCheck)
                {
                    pressed = true;

                    for (int o = 0; o < oldPressedKeys.Length && !foundOld; o++)
                    {
                        if (pressedKeys[p] == oldPressedKeys[o])
                        {
                            foundOld = true;

                            pressed = false;
                        }
                    }
                }
            }
        }

        return pressed;
    }
    #endregion

    public enum TOOL_BOX
    {
        JOINT,
        QUAD,
        COLL,
        GAME,
        SKIN,
        TEXT,
        CURVE,
        MAX
    }

    /// <summary>
    /// Leaves pos unchanged.
    /// </summary>
    public void ConvertGameFontToScreen(ref Vector2 pos)
    {
    }

    public void ConvertHudFontToScreen(ref Vector2 pos)
    {
    }

    public virtual void SaveSceneOnly(string fnamePath)
    {
    }

    /// <summary>
    /// Each value is a distinct bit, so difficulties can be combined and tested with bitwise
    /// operators.
    /// </summary>
    public enum DifficultyFlags
    {
        NORMAL = 1,

        HARD = 2,

        CHILLED = 4

    }

    /// <summary>
    /// The virtual members from here down are defaults for a subclass to override; they do nothing
    /// or return false, null, zero or 1.
    /// </summary>
    public virtual bool AnimToolActive()
    {
        return false;
    }

    public virtual bool AllowVerletUpdate()
    {
        return false;
    }

    public virtual bool AllowJointLines()
    {
        return false;
    }

    public virtual bool AllowQuadLines()
    {
        return false;
    }

    public virtual bool AllowCollLines()
    {
        return false;
    }

    public virtual int EasySaverIteration
    {
        // Always reports 1, and assignments are ignored.
        get { return 1; }
        set { }
    }

    public virtual void HackDrawCurveToolLines()
    {
    }

    public virtual void SkinToolClearList()
    {
    }

    public virtual void SkinToolAddNewSkin(string newSkinPath)
    {
    }

    public virtual void NewNodeSelected(AnimNode newNode)
    {
    }

    public virtual TBox.ONCallback GetToolCallback(TOOL_BOX toolIndex)
    {
        return null;
    }

    public virtual Vector2 MouseScreenPos()
    {
        return Vector2.Zero;
    }
}
