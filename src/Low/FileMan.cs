/*
 * Builds the file paths for each asset kind from one start folder and keeps a fixed-size texture
 * cache keyed by partial path names. LoadTexture either hands the request to a ContentManager or
 * serves the cache. The cache is a HashGroup: its bucketed linked lists map a name to a slot, and
 * the textures array holds that slot's texture. Slots are handed out in increasing order and are
 * not reused until InterLevelReset replaces the whole cache. ASSERT logs failures to the error
 * file, then throws in windowed mode or leaves fullscreen.
 */
using System;
using System.Diagnostics;
using System.IO;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Content;
using Microsoft.Xna.Framework.Graphics;

namespace Low
{
    public class FileMan
    {
        public LowGame game = null;
        public string filePathStart;
        /// <summary>
        /// Shared by every instance and overwritten by each constructor, so the static path helper
        /// uses the start path of the most recently constructed FileMan.
        /// </summary>
        public static string filePathStartStatic;

        /// <summary>
        /// Not set here; callers must assign folderNameStatic and extStatic before calling
        /// GetFullFileNameStatic, which joins them with the static start path.
        /// </summary>
        public static string folderNameStatic;
        public static string extStatic;


        //extensions
        public static string TextureExt = "png";

        public static string DrawNodeExt = "art";
        public static string GameplayExt = "gpl";
        public static string LevelExt = "lev";
        public static string AnimExt = "anm";

        //folders
        public static string TextureFolder = "textures";
        public static string DrawNodeFolder = "drawNodes";
        public static string GameplayFolder = "gameplayData";
        public static string LevelFolder = "levels";
        public static string AnimFolder = "anims";

        //full paths
        public string filePathStartTexture;
        public string filePathStartNode;
        public string filePathStartGameplay;
        public string filePathStartLevel;
        public string filePathStartAnim;
        public string filePathStartAudio;
        //
        //texture handling
        //
        HashGroup textureHash;
        public bool printRepeatLoads = false;
        public bool printLoads = true;

        /// <summary>
        /// The audio folder string already starts and ends with a separator; without a content
        /// manager a further Win subfolder is appended.
        /// </summary>
        public static string AudioFolder = Path.DirectorySeparatorChar + "audio" + Path.DirectorySeparatorChar;
        public static string AudioFolderNoContentMan = AudioFolder + "Win" + Path.DirectorySeparatorChar;

        public BigFile bigFileTextures = null;
        /// <summary>
        /// Capacity used to size the texture cache on construction and on each InterLevelReset;
        /// TextureHashNearLimit also measures against it.
        /// </summary>
        public int textureMax = 200;
        public Texture2D[] textures = null;
        public static string hashStr = Path.DirectorySeparatorChar.ToString();
        public static string dotStr = ".";

        protected static string loadTextureStr = "Load Texture: ";
        protected static string foundIndexStr = "Found index: ";
        public static string gcMemStr = "\nGCMem: ";
        protected static string newIndexStr = "New index: ";
        protected static string stackStr = "\nStack: ";
        protected static string noMoreSpaceStr = ". No more space.";

        //custom hash tables for the textures
        public class HashAssedTable
        {
            /// <summary>
            /// One linked list per bucket; a name goes to one bucket by its first two characters
            /// and is then found by a linear walk of that list.
            /// </summary>
            public HashAssedList[] lists;
            public int listMax = 10;
            public HashAssedTable(int listNum)
            {
                listMax = listNum;
                lists = new HashAssedList[listMax];
                for (int i = 0; i < listMax; i++)
                {
                    lists[i] = new HashAssedList();
                }
            }

            //seems like its hard to have a good hash (converting str into int)
            //i really just need for a solid performance increase on
            //file access... its not that slow
            int FindIndexForList(string testStr)
            {
                // Callers must pass names of at least two characters, since both of the first two
                // are read. For example "ab" gives (97 + 98) % 10 = 5 with ten buckets.
                char[] c = testStr.ToCharArray();
                int index = (c[0] + c[1]) % listMax;
                return index;
            }

            /// <summary>
            /// Returns the slot stored for the name, or -1 when the bucket holds no node with that
            /// exact string.
            /// </summary>
            public int FindIndex(string testStr)
            {
                int index = FindIndexForList(testStr);
                int result = lists[index].FindFileIndex(testStr);
                return result;
            }

            public void AddIndex(string addStr, int addIndex)
            {
                int index = FindIndexForList(addStr);
                lists[index].Add(addStr,addIndex);
            }

            /// <summary>
            /// The name only picks the bucket; inside it the node is matched by slot index.
            /// </summary>
            public void RemoveIndex(string removeStr, int removeIndex)
            {
                int index = FindIndexForList(removeStr);
                lists[index].Remove(removeStr,removeIndex);
            }
        }

        /// <summary>
        /// Doubly linked list of name-to-slot nodes, appended at the tail, with head as the only
        /// entry point; an empty list has a null head.
        /// </summary>
        public class HashAssedList
        {
            public HashNode head;
            public void Add(string newStr, int newIndex)
            {
                HashNode newNode = new HashNode(newStr, newIndex);
                HashNode node = head;
                if (node != null)
                {
                    // Walks to the last node, so each append costs the length of the list.
                    while (node.next != null)
                    {
                        node = node.next;
                    }
                    newNode.prev = node;
                    node.next = newNode;
                }
                else
                    head = newNode;
            }

            public void Remove(string newStr, int newIndex)
            {
                HashNode node = head;
                while (node != null)
                {
                    // Removes the first node whose slot equals newIndex; the string argument is
                    // not compared, and nothing happens if no node matches.
                    if (node.fileIndex == newIndex)
                    {
                        if (node == head)
                        {
                            head = head.next;
                        }

                        if (node.prev != null)
                            node.prev.next = node.next;
                        if (node.next != null)
                            node.next.prev = node.prev;
                        node = null;
                        break;

                    }
                    else
                        node = node.next;
                }
            }

            public int FindFileIndex(string testStr)
            {
                HashNode node = head;

                // Uses string equality; if a name was added twice, the earlier node wins.
                while (node != null && node.fileStr != testStr)
                    node = node.next;

                if (node != null)
                    return node.fileIndex;
                else
                    return -1;
            }
        }

        public class HashNode
        {
            public string fileStr;
            public int fileIndex;
            public HashNode prev;
            public HashNode next;

            public HashNode(string newStr, int newIndex)
            {
                prev = null;
                next = null;
                fileStr = newStr;
                fileIndex = newIndex;
            }
        }

        /// <summary>
        /// Cache bookkeeping for the textures array. currentIndex is the next free slot and only
        /// grows. namesList records the name loaded into each slot, and the table maps a name back
        /// to its slot.
        /// </summary>
        public class HashGroup
        {
            public int currentIndex = 0;
            public string[] namesList = null;
            public int maxEntries = 100;
            public HashAssedTable table = new HashAssedTable(10);

            public HashGroup(int newMaxEntries)
            {
                currentIndex = 0;
                maxEntries = newMaxEntries;
                namesList = new string[maxEntries];
                table = new HashAssedTable(10);
            }
        }

        /// <summary>
        /// Builds every per-kind folder path from startPath joined with the directory separator.
        /// When usesContentManager is true the audio path skips the Win subfolder.
        /// </summary>
        public FileMan(LowGame newGame, string startPath,
            bool usesContentManager)
        {
            game = newGame;
            filePathStart = startPath;
            // Also updates the static copy that GetFullFileNameStatic uses.
            filePathStartStatic = startPath;

            filePathStartTexture = startPath + hashStr + TextureFolder;
            filePathStartNode = startPath + hashStr + DrawNodeFolder;
            filePathStartGameplay = startPath + hashStr + GameplayFolder;
            filePathStartLevel = startPath + hashStr + LevelFolder;
            filePathStartAnim = startPath + hashStr + AnimFolder;
            if (usesContentManager)
                filePathStartAudio = startPath + AudioFolder;
            else
                filePathStartAudio = startPath + AudioFolderNoContentMan;

            // The texture cache and array are only created when a game is passed; with a null game
            // they stay null.
            if (newGame != null)
            {
                textureHash = new HashGroup(textureMax);
                textures = new Texture2D[textureHash.maxEntries];
            }

            bigFileTextures = null;
			// Turns load logging off, overriding the field's initial value of true.
			printLoads = false;
            printRepeatLoads = false;
        }

        /// <summary>
        /// Drops the cache and big file references; InterLevelReset creates a new cache and array.
        /// </summary>
        public virtual void Destroy()
        {
            textureHash = null;
            textures = null;
            bigFileTextures = null;
        }

        /// <summary>
        /// Starts a fresh cache and array at slot 0 with capacity textureMax, so every name loaded
        /// afterwards gets a new texture even if it was cached before.
        /// </summary>
        public virtual void InterLevelReset()
        {
            textureHash = new HashGroup(textureMax);
            textures = new Texture2D[textureHash.maxEntries];
        }

        /// <summary>
        /// Joins the static start path, folder name, file name and extension with the separator and
        /// a dot.
        /// </summary>
        public static string GetFullFileNameStatic(string fileName)
        {
            string result = filePathStartStatic + FileMan.hashStr +
                FileMan.folderNameStatic + FileMan.hashStr +
                fileName + FileMan.dotStr + FileMan.extStatic;
            return result;
        }

        public string GetFullAudioFileName(string fileName)
        {
            string result = filePathStartAudio + hashStr + fileName;
            return result;
        }

        public string GetFullTextureFileName(string fileName)
        {
            // For example, with a start path of data on Windows, hero becomes
            // data\textures\hero.png; the other per-kind helpers follow the same pattern with
            // their own folder and extension.
            string result = filePathStartTexture + hashStr + fileName +
                dotStr + TextureExt;
            return result;
        }

        public string GetFullNodeFileName(string fileName)
        {
            string result = filePathStartNode + hashStr + fileName +
                dotStr + DrawNodeExt;
            return result;
        }

        public string GetFullGameplayFileName(string fileName)
        {
            string result = filePathStartGameplay + hashStr + fileName +
                dotStr + GameplayExt;
            return result;
        }

        public string GetFullLevelFileName(string fileName)
        {
            string result = filePathStartLevel + hashStr + fileName +
                dotStr + LevelExt;
            return result;
        }

        public string GetFullAnimFileName(string fileName)
        {
            string result = filePathStartAnim + hashStr + fileName +
                dotStr + AnimExt;
            return result;
        }

        /// <summary>
        /// These folder helpers return a relative folder name with a trailing separator, as used to
        /// prefix ContentManager asset names.
        /// </summary>
        public static string GetTextureFolderName()
        {
            string result = TextureFolder + hashStr;
            return result;
        }

        public static string GetDrawNodeFolderName()
        {
            string result = DrawNodeFolder + hashStr;
            return result;
        }

        public static string GetGameplayFolderName()
        {
            string result = GameplayFolder + hashStr;
            return result;
        }

        public static string GetLevelFolderName()
        {
            string result = LevelFolder + hashStr;
            return result;
        }

        public static string GetAnimFolderName()
        {
            string result = AnimFolder + hashStr;
            return result;
        }

        /// <summary>
        /// Disposes the texture and empties its slot, then drops the name from the table.
        /// currentIndex is left as it was, so the freed slot is not handed out again and a later
        /// load of that name takes a new slot.
        /// </summary>
        public void RemoveTexture(string partialPathName)
        {
            int removeIndex = textureHash.table.FindIndex(partialPathName);
            if (removeIndex > -1)
            {
                textures[removeIndex].Dispose();
                textures[removeIndex] = null;
                textureHash.table.RemoveIndex(partialPathName, removeIndex);
            }
        }

        /// <summary>
        /// True once fewer than ten slots remain below textureMax; with textureMax 200,
        /// currentIndex 189 gives false and 190 gives true.
        /// </summary>
        public bool TextureHashNearLimit()
        {
            if (textureHash.currentIndex + 10 < textureMax)
                return false;
            else
                return true;
        }

        /// <summary>
        /// Returns the cached texture for partialPathName, loads it into the next free slot, or
        /// returns null when every slot is taken. newFilePath is only read on the disk path.
        /// </summary>
        public Texture2D LoadTexture(
            GraphicsDeviceManager graphics, 
            string newFilePath,
            string partialPathName, 
            ContentManager contentMan)
        {
            // With a content manager and no big file, the cache is bypassed and the asset name is
            // the texture folder plus the partial name, without an extension.
            if (contentMan != null && bigFileTextures == null)
                return contentMan.Load<Texture2D>(GetTextureFolderName() + partialPathName);
            else
            {

                // A hit returns the existing texture with no reload; logging the repeat needs both
                // print flags set.
                int loadIndex = textureHash.table.FindIndex(partialPathName);
                string printLine = loadTextureStr + partialPathName + dotStr;

                if (loadIndex > -1)
                {
                    if (printLoads == true && printRepeatLoads == true)
                    {
                        printLine += foundIndexStr + loadIndex + gcMemStr +
                        System.GC.GetTotalMemory(false);
                        System.Console.WriteLine(printLine);
                    }
                    return textures[loadIndex];
                }
                else if (textureHash.currentIndex < textureHash.maxEntries)
                {
                    // The name is registered under the current slot before the texture is created,
                    // and the slot is claimed by the increment below.
                    textureHash.table.AddIndex(partialPathName, textureHash.currentIndex);
                    int filesIndex = textureHash.currentIndex;
                    // A blank 256 by 256 Color texture fills the slot first and stays there if the
                    // big file lookup fails.
                    textures[filesIndex] = new Texture2D(graphics.GraphicsDevice, 256, 256, false,
                        SurfaceFormat.Color);

                    //bigfile
                    if (bigFileTextures != null)
                    {
                        // The bytes from the big file are written straight into the placeholder,
                        // which keeps its 256 by 256 size. If LoadWrap returns false, the slot
                        // keeps the blank texture but is still registered and counted.
                        if (BigFile.LoadWrap(bigFileTextures, partialPathName))
                        {
                            textures[filesIndex].SetData<byte>(bigFileTextures.byteArray.array,
                                (int)bigFileTextures.byteArray.arrayIndex, (int)bigFileTextures.byteArray.arrayCount);
                        }
                    }
                    //original.. windows only
                    else
                    {
                        ASSERT(File.Exists(newFilePath), "texture: " + newFilePath + " does not exist.");
                        using (FileStream fs = File.OpenRead(newFilePath))
                        {
                            // The placeholder is replaced by the texture read from disk, with its
                            // real size, and then disposed.
                            Texture2D placeholder = textures[filesIndex];
                            textures[filesIndex] = Texture2D.FromStream(graphics.GraphicsDevice, fs);
                            placeholder.Dispose();
                        }
                    }

                    // Records the name for the slot and advances to the next free slot.
                    textureHash.namesList[filesIndex] = partialPathName;
                    textureHash.currentIndex++;

                    // Filling the last slot is allowed and its texture is returned; only later
                    // loads are refused below.
                    ASSERT(textureHash.currentIndex <= textureHash.maxEntries,
                        "Allocate more texture space in FileMan.");
                    if (printLoads == true)
                    {
                        printLine += newIndexStr + filesIndex + gcMemStr +
                        System.GC.GetTotalMemory(false);
                        System.Console.WriteLine(printLine);
                    }
                    return textures[filesIndex];
                }
                else
                {
                    // Reached once currentIndex equals maxEntries; the caller gets null and only a
                    // console message.
                    System.Console.WriteLine("Unable to load texture " + partialPathName + noMoreSpaceStr);
                    return null;
                }
            }
        }

        /// <summary>
        /// Does nothing when the condition holds. Otherwise it saves the message and the caller's
        /// frame to the error file. In windowed mode, or with no game, it then throws. In
        /// fullscreen it prints the message, leaves fullscreen and returns, so the caller keeps
        /// running.
        /// </summary>
        public void ASSERT(bool condition, string message)
        {
            if (condition == false)
            {
                StackTrace st = new StackTrace(true);
                bool fullScreen = false;
                if (game != null)
                {
                    fullScreen = game.graphics.IsFullScreen;
                }

                // Frame 1 is the method that called ASSERT, so the report points at the failing
                // check rather than at ASSERT itself.
                string exceptionMsg = message + stackStr + st.GetFrame(1).ToString();
                LowGame.SaveToErrorFile(exceptionMsg);
                if (fullScreen == false)
				{
                    throw new Exception(exceptionMsg);
				}
                else
                {
                    // Throwing is skipped in fullscreen; the toggle brings the window back so
                    // later errors can be seen.
                    System.Console.WriteLine(exceptionMsg);
                    game.graphics.ToggleFullScreen();
                }
            }
        }
    }

}
