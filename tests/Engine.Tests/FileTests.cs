/*
 * Tests for how FileMan builds file paths and caches textures, how BigFile packs and finds files,
 * how ByteCounter writes and reads its header and body, how GameplayData saves and loads, and how
 * the save helpers number their file names. Each test gets its own temp folder, made in the
 * constructor and deleted in Dispose. Tests that need a graphics device or the game's key state
 * run their bodies through GameHost.Run. FileMan.folderNameStatic and FileMan.extStatic are static
 * and shared between tests, so each test that relies on them sets them just before use.
 */
using System;
using System.IO;
using System.Text;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;

public class FileTests : IDisposable
{
    /// <summary>
    /// A GUID in "N" form has no hyphens, and it gives each instance its own folder, so no test
    /// sees another test's files.
    /// </summary>
    readonly string root = Path.Combine(Path.GetTempPath(), "low_files_" + Guid.NewGuid().ToString("N"));

    public FileTests()
    {
        Directory.CreateDirectory(root);
    }

    public void Dispose()
    {
        // The recursive delete also removes the nested folders that Write creates.
        Directory.Delete(root, true);
    }

    /// <summary>
    /// Joins parts under root and creates any missing folders before writing; for example, ("x",
    /// "anims", "run", "walk.anm") gives root/anims/run/walk.anm.
    /// </summary>
    string Write(string text, params string[] parts)
    {
        string path = Path.Combine(root, Path.Combine(parts));
        Directory.CreateDirectory(Path.GetDirectoryName(path));
        File.WriteAllText(path, text);
        return path;
    }

    [Fact]
    public void FileManPathsResolveUnderItsStartFolder()
    {
        // No game is needed for path building. With false, the audio name resolves under
        // audio/Win, as the loop below checks; with true, the audio start is plain audio/.
        FileMan fileMan = new FileMan(null, root, false);
        // Each file sits in the folder and has the extension its getter expects. Only the audio
        // getter is given its extension, as "jump.wav".
        string[] made =
        {
            Write("t", "textures", "hero.png"), Write("n", "drawNodes", "hero.art"),
            Write("g", "gameplayData", "hero.gpl"), Write("l", "levels", "one.lev"),
            Write("a", "anims", "walk.anm"), Write("s", "audio", "Win", "jump.wav"),
        };
        string[] built =
        {
            fileMan.GetFullTextureFileName("hero"), fileMan.GetFullNodeFileName("hero"),
            fileMan.GetFullGameplayFileName("hero"), fileMan.GetFullLevelFileName("one"),
            fileMan.GetFullAnimFileName("walk"), fileMan.GetFullAudioFileName("jump.wav"),
        };
        for (int i = 0; i < made.Length; i++)
        {
            // GetFullPath normalizes both sides, so a difference in separators alone cannot fail
            // the match.
            Assert.Equal(Path.GetFullPath(made[i]), Path.GetFullPath(built[i]));
        }
        Assert.Equal(Path.Combine(root, "audio") + Path.DirectorySeparatorChar,
            new FileMan(null, root, true).filePathStartAudio);
        // The static getter reads these two shared static fields, so they must be set before it is
        // called.
        FileMan.folderNameStatic = FileMan.AnimFolder;
        FileMan.extStatic = FileMan.AnimExt;
        Assert.Equal(Path.GetFullPath(made[4]), Path.GetFullPath(FileMan.GetFullFileNameStatic("walk")));
    }

    [Fact]
    public void FileManCachesLoadedTextures()
    {
        GameHost.Run(game =>
        {
            FileMan fileMan = new FileMan(game, root, false);
            Directory.CreateDirectory(Path.Combine(root, "textures"));
            foreach (string name in new[] { "hero", "tree", "rock" })
            {
                // Writes the same blank 4x2 PNG under three names, so the Width checks below show
                // which texture was loaded.
                using (Texture2D t = new Texture2D(game.GraphicsDevice, 4, 2))
                using (FileStream fs = File.Create(fileMan.GetFullTextureFileName(name)))
                {
                    t.SaveAsPng(fs, 4, 2);
                }
            }

            // The cache is keyed by the name argument ("hero"), not by the path.
            Texture2D hero = fileMan.LoadTexture(game.graphics, fileMan.GetFullTextureFileName("hero"), "hero", null);
            Assert.Equal(4, hero.Width);
            // A second load is served from the cache, even once the file is gone.
            File.Delete(fileMan.GetFullTextureFileName("hero"));
            Assert.Same(hero, fileMan.LoadTexture(game.graphics, fileMan.GetFullTextureFileName("hero"), "hero", null));

            Texture2D tree = fileMan.LoadTexture(game.graphics, fileMan.GetFullTextureFileName("tree"), "tree", null);
            // Removing a texture disposes it and drops its key, so the next load of "tree" reads
            // the file again and makes a new texture.
            fileMan.RemoveTexture("tree");
            Assert.True(tree.IsDisposed);
            Assert.Same(hero, fileMan.LoadTexture(game.graphics, fileMan.GetFullTextureFileName("hero"), "hero", null));
            Texture2D treeAgain = fileMan.LoadTexture(game.graphics, fileMan.GetFullTextureFileName("tree"), "tree", null);
            Assert.NotSame(tree, treeAgain);
            Assert.False(treeAgain.IsDisposed);

            // Removed slots are not reused; near the limit once ten or fewer slots are left.
            fileMan.textureMax = 13;
            // The counts below work only if the reset starts the slot count from zero. With 13
            // slots, "tree" leaves 12 free, "rock" leaves 11 because the removed slot is not
            // reused, and the second "tree" leaves 10, which is near the limit.
            fileMan.InterLevelReset();
            fileMan.LoadTexture(game.graphics, fileMan.GetFullTextureFileName("tree"), "tree", null);
            Assert.False(fileMan.TextureHashNearLimit());
            fileMan.RemoveTexture("tree");
            fileMan.LoadTexture(game.graphics, fileMan.GetFullTextureFileName("rock"), "rock", null);
            Assert.False(fileMan.TextureHashNearLimit());
            fileMan.LoadTexture(game.graphics, fileMan.GetFullTextureFileName("tree"), "tree", null);
            Assert.True(fileMan.TextureHashNearLimit());

            // The load that fills the last slot still returns its texture; the next one is refused.
            fileMan.textureMax = 1;
            // With one slot, "rock" takes it and is still returned; "tree" finds no slot left and
            // gets null.
            fileMan.InterLevelReset();
            Assert.Equal(4, fileMan.LoadTexture(game.graphics, fileMan.GetFullTextureFileName("rock"), "rock", null).Width);
            Assert.Null(fileMan.LoadTexture(game.graphics, fileMan.GetFullTextureFileName("tree"), "tree", null));
        });
    }

    [Fact]
    public void BigFilePacksOneExtensionAndFindsEntriesByFolderAndName()
    {
        // Made and discarded before the shared static fields are set; the BigFile calls below use
        // no instance.
        new FileMan(null, root, false);
        // Only files ending in this extension are packed, so walk.txt is left out.
        FileMan.folderNameStatic = "anims";
        FileMan.extStatic = "anm";
        Write("top", "anims", "idle.anm");
        Write("run walk", "anims", "run", "walk.anm");
        Write("ignored", "anims", "run", "walk.txt");
        Write("inner", "anims", "run", "run", "walk.anm");
        Write("jump walk", "anims", "jump", "walk.anm");
        // Writes a record of every matching file under root; GetRecordName(root) gives the name to
        // load it back by.
        BigFile.RecordAllFiles(root, false);

        BigFile big = BigFile.LoadBigFile(BigFile.GetRecordName(root), "anims");
        Func<string, string> find = path =>
        {
            // On a match, big.byteArray points at that entry's bytes: arrayIndex is its start,
            // arrayCount its length, and arrayGroupEnd their sum.
            if (!BigFile.LoadWrap(big, Path.Combine(root, path)))
            {
                return null;
            }
            ByteArray b = big.byteArray;
            Assert.Equal(b.arrayIndex + b.arrayCount, b.arrayGroupEnd);
            return Encoding.UTF8.GetString(b.array, (int)b.arrayIndex, (int)b.arrayCount);
        };
        Assert.Equal("run walk", find(Path.Combine("anims", "run", "walk.anm")));
        // Folder and file names match regardless of case.
        Assert.Equal("jump walk", find(Path.Combine("anims", "JUMP", "Walk.anm")));
        Assert.Equal("top", find(Path.Combine("anims", "idle.anm")));
        // Only the last folder's name is matched, and the first folder of that name wins.
        Assert.Equal("run walk", find(Path.Combine("anims", "run", "run", "walk.anm")));
        // idle.anm exists only at the top of anims, so under "jump" nothing matches; a failed
        // lookup leaves arrayGroupEnd at 0.
        Assert.Null(find(Path.Combine("anims", "jump", "idle.anm")));
        Assert.Equal(0, big.byteArray.arrayGroupEnd);
        // The block read after the table holds exactly the packed files.
        Assert.Equal("top".Length + "run walk".Length + "inner".Length + "jump walk".Length,
            big.byteArray.array.Length);
    }

    [Fact]
    public void ByteCounterWritesOneHeaderAndReadsTheBodyBack()
    {
        // The body is 13 bytes: "first\n" is 6 and "second\n" is 7.
        string path = Write("first\nsecond\n", "levels", "one.lev");
        ByteCounter.CountBytes(path);
        // If the second call added another header, the file would be longer than the length
        // checked below: prefix length plus 4 plus 13.
        ByteCounter.CountBytes(path);

        BinaryReader br = new BinaryReader(File.OpenRead(path));
        Assert.Equal(ByteCounter.countBytePrefix, AnimNode.ReadString(br));
        Assert.Equal(13, AnimNode.ReadLong(br));
        Assert.Equal(ByteCounter.countBytePrefix.Length + 4 + 13, br.BaseStream.Length);
        // Reads the body that follows the header into the shared static ByteArray.
        ByteCounter.ReadByteArray(ByteCounter.byteArray, br, path);
        Assert.Equal(13, ByteCounter.byteArray.arrayCount);
        // The strings come back one line at a time, without their newlines.
        Assert.Equal("first", AnimNode.ReadString(ByteCounter.byteArray));
        Assert.Equal("second", AnimNode.ReadString(ByteCounter.byteArray));
        File.Delete(path);
        // A long past the int range reads whole through the international reader too.
        Assert.Equal(5000000000L, AnimNode.ReadLongInternational(new BinaryReader(new MemoryStream(Encoding.UTF8.GetBytes("5000000000\n")))));
    }

    [Fact]
    public void GameplayDataSavesAndLoads()
    {
        GameHost.Run(game =>
        {
            FileMan fileMan = new FileMan(game, root, false);
            Directory.CreateDirectory(Path.Combine(root, "gameplayData"));
            // "hero" saves a pose name and two anim names; "none" keeps every default.
            GameplayData data = new GameplayData();
            data.RefPoseName = "stand";
            data.animNames = new[] { "walk", "jump" };
            GameplayData none = new GameplayData();
            foreach (string name in new[] { "hero", "none" })
            {
                using (FileStream fs = File.Create(fileMan.GetFullGameplayFileName(name)))
                {
                    (name == "hero" ? data : none).Save(fs);
                }
            }

            // Both reads reuse the game's one gameplay ByteArray, and each ReadByteArray refills
            // it.
            ByteArray bytes = game.GetGameplayByteArray();
            ByteCounter.ReadByteArray(bytes, new BinaryReader(File.OpenRead(fileMan.GetFullGameplayFileName("hero"))), null);
            GameplayData loaded = new GameplayData();
            loaded.Load(bytes, null);
            Assert.Equal("stand", loaded.RefPoseName);
            Assert.Equal(new[] { "walk", "jump" }, loaded.animNames);

            // A list never set reloads as an empty one.
            ByteCounter.ReadByteArray(bytes, new BinaryReader(File.OpenRead(fileMan.GetFullGameplayFileName("none"))), null);
            loaded.Load(bytes, null);
            // An unset pose name reloads as an empty string.
            Assert.Equal("", loaded.RefPoseName);
            Assert.Empty(loaded.animNames);
        });
    }

    [Fact]
    public void EasySaverNumbersShiftSavesAndResumesFromALoadedName()
    {
        // No file is written at this path: the saver only changes the name it is given.
        string walk = Path.Combine(root, "walk.anm");
        GameHost.Run(game =>
        {
            try
            {
                EasySaver saver = new EasySaver(game, Keys.F5);
                game.oldPressedKeys = new Keys[0];
                // F5 is down now and was not down last frame, so it counts as a new press.
                game.pressedKeys = new[] { Keys.F5 };
                string save = walk;
                // Without shift, the name comes back unchanged.
                Assert.True(saver.Update(true, ref save));
                Assert.Equal(walk, save);

                // With shift held, each press moves the number up by one: walk.anm becomes
                // walk__2.anm, then walk__3.anm.
                InputTests.HoldKeys(Keys.LeftShift);
                Assert.True(saver.Update(true, ref save));
                Assert.Equal(Path.Combine(root, "walk__2.anm"), save);
                Assert.True(saver.Update(true, ref save));
                Assert.Equal(Path.Combine(root, "walk__3.anm"), save);
                // No file set: the press is seen but nothing is renamed.
                Assert.True(saver.Update(false, ref save));
                Assert.Equal(Path.Combine(root, "walk__3.anm"), save);
                // Held from the last frame: no new press.
                game.oldPressedKeys = game.pressedKeys;
                Assert.False(saver.Update(true, ref save));

                // The number after "__" sets the iteration; walk__7 gives 7.
                saver.UpdateIteration(Path.Combine(root, "walk__7.anm"));
                Assert.Equal(7, saver.iteration);
                // No suffix, a non-number or 0 all set the iteration back to 1.
                foreach (string odd in new[] { "walk.anm", "walk__x.anm", "walk__0.anm" })
                {
                    saver.UpdateIteration(Path.Combine(root, odd));
                    Assert.Equal(1, saver.iteration);
                }
            }
            finally
            {
                // Keyboard state is static, so the shift key is cleared here to keep it out of
                // other tests.
                InputTests.HoldKeys();
            }
        });
    }

    [Fact]
    public void EasySaverEditorSavesTheSceneAndNumberedCopies()
    {
        GameHost.Run(game =>
        {
            TestGame editor = game;
            // The game outlives each test, so scenes saved by earlier tests are cleared first.
            editor.savedScenes.Clear();
            editor.currentFileName = new TBox(Path.Combine(root, "walk__4.lev"), Vector2.Zero, Vector3.One, null, null);
            editor.currentFileSet = false;
            editor.oldPressedKeys = new Keys[0];
            // oldPressedKeys stays empty while S is down, so every Update below sees a new press.
            editor.pressedKeys = new[] { Keys.S };
            EasySaverEditor saver = new EasySaverEditor(editor, Keys.S);
            try
            {
                // Without a current file the press is seen and nothing is saved.
                Assert.True(saver.Update());
                Assert.Empty(editor.savedScenes);
                editor.currentFileSet = true;
                // With a file set and no shift, the scene is saved under walk__4.lev as it stands.
                Assert.True(saver.Update());
                // Takes the 4 from walk__4, so the shifted saves go on to 5 and 6.
                saver.UpdateIteration(editor.currentFileName.Text);
                InputTests.HoldKeys(Keys.RightShift);
                Assert.True(saver.Update());
                Assert.True(saver.Update());
                Assert.Equal(new[] { Path.Combine(root, "walk__4.lev"), Path.Combine(root, "walk__5.lev"),
                    Path.Combine(root, "walk__6.lev") }, editor.savedScenes);
            }
            finally
            {
                // Clears the file flag and held keys on the shared game so later tests start
                // without them.
                editor.currentFileSet = false;
                InputTests.HoldKeys();
            }
        });
    }
}
