/*
 * Packs every file with the FileMan extension under one root folder into a single archive, and
 * later loads that archive and points a byte window at one packed file. RecordAllFiles walks the
 * folder tree twice in the same order. The first pass writes a table of directory names, file
 * names, byte offsets and byte counts, ending with a marker and the total byte count. The second
 * pass appends the raw bytes of each file. LoadAndBuildBigFile reads the table back into linked
 * DirGroup and FileGroup lists and pulls all file bytes into one ByteArray. LoadWrap then looks up
 * a path in those lists to set the read window.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

public class BigFile
{
    public static string drawNodeFileName = "DrawNodeBigFile";
    public static string animFileName = "AnimBigFile";
    public static string gameplayFileName = "GameplayBigFile";
    public static string drawNodeExt = "xxd";
    public static string animExt = "xxa";
    public static string gameplayExt = "xxg";
    /// <summary>
    /// Written as the only line of each placeholder file made by UpdateFile.
    /// </summary>
    public static string fileAutoGenStr = "This file is a placeholder for the BigFile compilation and is auto-generated. Any changes here will be overwritten.";
    /// <summary>
    /// Marker that separates the last directory entry of the table from the total byte count, and
    /// the total from the file data.
    /// </summary>
    public static string endOfTableString = "EndOfTable";
    /// <summary>
    /// Starts with a separator, so it is appended to a folder path that has no trailing separator.
    /// </summary>
    public static string fname = Path.DirectorySeparatorChar + "bigFileTemp.txt";

    public string nodeStartName;
    public ByteArray byteArray = null;

    /// <summary>
    /// Running offset shared by all recording calls: RecordAllFiles resets it, and SaveFileInfo
    /// advances it by each file's size. Two recordings must not run at the same time.
    /// </summary>
    private static int fileByteStart = 0;
    private static int fileByteCount = 0;

    /// <summary>
    /// One table entry for a packed file: its name without extension, plus the offset and length of
    /// its bytes inside byteArray.
    /// </summary>
    public class FileGroup
    {
        public string fileName = null;
        public int fileByteCount = 0;
        public int fileByteStart = 0;

        public FileGroup next = null;
    }

    /// <summary>
    /// One directory from the table, holding the head of its own list of files. DirGroups are
    /// chained in the order the directories were recorded.
    /// </summary>
    public class DirGroup
    {
        public string dirName = null;
        public FileGroup fileGroup = null;

        public DirGroup next = null;
    }

    public DirGroup dirGroup = null;

    public BigFile()
    {
    }

    /// <summary>
    /// Replaces any existing file at the path with a new one that holds only the placeholder line.
    /// </summary>
    public static void UpdateFile(string pathFileFull)
    {
        if (File.Exists(pathFileFull) == true)
        {
            File.Delete(pathFileFull);
        }

        // create the file
        using (FileStream fs = File.Create(pathFileFull))
        {
            AnimNode.AddTextLine(fs, fileAutoGenStr);

            fs.Close();
        }
    }

    public static void UpdateFileDrawNode(string startPath)
    {
        UpdateFile(startPath + FileMan.hashStr + drawNodeFileName + FileMan.dotStr + drawNodeExt);
    }

    public static void UpdateFileAnim(string startPath)
    {
        UpdateFile(startPath + FileMan.hashStr + animFileName + FileMan.dotStr + animExt);
    }

    public static void UpdateFileGameplay(string startPath)
    {
        UpdateFile(startPath + FileMan.hashStr + gameplayFileName + FileMan.dotStr + gameplayExt);
    }

    public static string GetRecordName( string filePathStart )
    {
        return filePathStart + fname;
    }
    /// <summary>
    /// Writes the whole archive to bw: the table first, then the end marker, then the total byte
    /// count, then the data. The offsets in the table are only valid because
    /// RecursiveRecordFileData visits the files in the same order as RecursiveRecordFileInfo. For
    /// example, files of 100 and 40 bytes get starts 0 and 100, and the total written is 140.
    /// </summary>
    public static void RecordAllFiles(BinaryWriter bw, string filePathStart, bool calledFromCP)
    {
        filePathStart = filePathStart + FileMan.hashStr + FileMan.folderNameStatic;

        fileByteStart = 0;
        RecursiveRecordFileInfo(bw, filePathStart);

        AnimNode.AddTextLine(bw, endOfTableString);
        // After the info pass, the running offset equals the sum of all file sizes.
        int fileByteTotal = fileByteStart;
        AnimNode.AddTextLine(bw, (fileByteTotal).ToString());

        RecursiveRecordFileData(bw, filePathStart, filePathStart, FileMan.folderNameStatic);
    }
    /// <summary>
    /// fname begins with a separator, so filePathStart should not end with a separator.
    /// </summary>
    public static void RecordAllFiles( string filePathStart, bool calledFromCP )
    {
        // Any earlier archive is deleted, so each call rebuilds it from scratch.
        string workingFName = GetRecordName(filePathStart);

        if (File.Exists(workingFName) == true)
        {
            File.Delete(workingFName);
        }

        // create the file
        using (FileStream fs = File.Create(workingFName))
        {
            BinaryWriter bw = new BinaryWriter(fs);

            RecordAllFiles(bw, filePathStart, calledFromCP);
        }
    }
    /// <summary>
    /// Writes one directory entry (the word dir, the directory's own name and its file count), then
    /// one entry per matching file. It then recurses into each subdirectory, so directories appear
    /// in depth-first preorder.
    /// </summary>
    protected static void RecursiveRecordFileInfo(BinaryWriter fs, string newPath)
    {
        AnimNode.AddTextLine(fs, "dir");

        DirectoryInfo d = new DirectoryInfo(newPath);
        AnimNode.AddTextLine(fs, d.Name);

        FileInfo[] fi_array = d.GetFiles("*." + FileMan.extStatic);
        AnimNode.AddTextLine(fs, fi_array.Length.ToString());

        if (fi_array.Length > 0)
        {
            for (int i = 0; i < fi_array.Length; i++)
            {
                SaveFileInfo(fs, fi_array[i]);
            }
        }

        DirectoryInfo[] dir_array = d.GetDirectories("*");

        if (dir_array.Length > 0)
        {
            for (int i = 0; i < dir_array.Length; i++)
            {
                RecursiveRecordFileInfo(fs, dir_array[i].FullName);
            }
        }
    }
    /// <summary>
    /// Writes the name without extension, the current offset and the file length. It then moves the
    /// offset past this file's bytes. The length is cast to int, so file sizes and the running
    /// total must fit in an int.
    /// </summary>
    private static void SaveFileInfo(BinaryWriter fs, FileInfo fileInfo)
    {
        AnimNode.AddTextLine(fs, Path.GetFileNameWithoutExtension(fileInfo.Name));

        AnimNode.AddTextLine(fs, (fileByteStart).ToString());
        fileByteCount = (int)fileInfo.Length;
        AnimNode.AddTextLine(fs, (fileByteCount).ToString());

        fileByteStart += fileByteCount;
    }
    /// <summary>
    /// Cuts the path down to the part after startName, lets FileMan turn that remainder into the
    /// real file name, and copies the file's whole contents into the archive in one read. It
    /// assumes startName occurs in fileName.
    /// </summary>
    private static void CopyFileData(string fileName, string startName, BinaryWriter bigFile)
    {
        int dirStringLen = fileName.IndexOf(startName);
        string updatedFileName = fileName.Remove(0, dirStringLen + startName.Length);
        string actualWorkingFName = FileMan.GetFullFileNameStatic(updatedFileName);

        FileStream fileFileStream = new FileStream(actualWorkingFName, FileMode.Open, FileAccess.Read, FileShare.Read);

        byte[] fileByteArray = new byte[fileFileStream.Length];
        fileFileStream.Read(fileByteArray, 0, fileByteArray.Length);  
        bigFile.Write(fileByteArray, 0, fileByteArray.Length);

        fileFileStream.Close();
        fileByteArray = null;
    }
    /// <summary>
    /// Takes the same depth-first path as RecursiveRecordFileInfo and appends each file's bytes in
    /// turn. newDirName is passed along but not read here.
    /// </summary>
    protected static void RecursiveRecordFileData(BinaryWriter fs, string newPath, string newDirName, string startName)
    {
        DirectoryInfo d = new DirectoryInfo(newPath);

        FileInfo[] fi_array = d.GetFiles("*." + FileMan.extStatic);

        if (fi_array.Length > 0)
        {
            for (int i = 0; i < fi_array.Length; i++)
            {
                string fileNameNoExt = Path.GetFileNameWithoutExtension(fi_array[i].Name);
                CopyFileData(newPath + FileMan.hashStr + fileNameNoExt, startName, fs);
            }
        }

        DirectoryInfo[] dir_array = d.GetDirectories("*");

        if (dir_array.Length > 0)
        {
            for (int i = 0; i < dir_array.Length; i++)
            {
                RecursiveRecordFileData(fs, newPath + FileMan.hashStr + dir_array[i].Name, dir_array[i].Name, startName);
            }
        }
    }

    /// <summary>
    /// The stream opened here is closed by the overload below once the archive is loaded.
    /// </summary>
    public static BigFile LoadBigFile(string fnamePath, string startName)
    {
        FileStream fs = new FileStream(fnamePath, FileMode.Open, FileAccess.Read, FileShare.Read);
        BinaryReader br = new BinaryReader(fs);

        return LoadBigFile(br, startName);
    }
    /// <summary>
    /// Closes the reader it is given, so the caller must not use it afterwards.
    /// </summary>
    public static BigFile LoadBigFile(BinaryReader br, string startName)
    {
        BigFile bigFile = LoadAndBuildBigFile(br);
        bigFile.nodeStartName = startName;

        br.Close();

        return bigFile;
    }
    private static void LoadFileInfo(BinaryReader sr, FileGroup fileGroup)
    {
        fileGroup.fileName = AnimNode.ReadString(sr);
        fileGroup.fileByteStart = AnimNode.ReadInt(sr);
        fileGroup.fileByteCount = AnimNode.ReadInt(sr);
    }
    /// <summary>
    /// Reads directory entries until the end marker, linking each directory after the previous one
    /// and each file after the previous one in its directory. It then reads the total byte count
    /// and loads that many bytes of packed data into a new ByteArray.
    /// </summary>
    protected static BigFile LoadAndBuildBigFile(BinaryReader sr)
    {
        BigFile bigFile = new BigFile();
        DirGroup prevDirGroup = null;

        bool finished = false;
        int fileByteTotal = 0;
        while (finished == false)
        {
            DirGroup newDirGroup = new DirGroup();
            // The first DirGroup made becomes the head of the list.
            if (bigFile.dirGroup == null)
            {
                bigFile.dirGroup = newDirGroup;
            }

            string typeOfData = AnimNode.ReadString(sr);
            // The token read here is the word dir for a directory entry; only the end marker stops
            // the loop.
            if (typeOfData == endOfTableString)
            {
                finished = true;
                fileByteTotal = AnimNode.ReadInt(sr);
            }
            else
            {
                newDirGroup.dirName = AnimNode.ReadString(sr);
                int fileCount = AnimNode.ReadInt(sr);

                FileGroup newFileGroup = null;
                FileGroup prevFileGroup = null;
                FileGroup firstFileGroup = null;
                for (int i = 0; i < fileCount; i++)
                {
                    newFileGroup = new FileGroup();
                    LoadFileInfo(sr, newFileGroup);

                    if (firstFileGroup == null)
                    {
                        firstFileGroup = newFileGroup;
                    }
                    if (prevFileGroup != null)
                    {
                        prevFileGroup.next = newFileGroup;
                    }
                    prevFileGroup = newFileGroup;
                }
                newDirGroup.fileGroup = firstFileGroup;

                if (prevDirGroup != null)
                {
                    prevDirGroup.next = newDirGroup;
                }
                prevDirGroup = newDirGroup;
            }
        }

        bigFile.byteArray = new ByteArray(fileByteTotal);
        sr.Read(bigFile.byteArray.array, 0, fileByteTotal);

        return bigFile;
    }
    /// <summary>
    /// Finds a packed file by path and sets byteArray's index, end and count to that file's bytes.
    /// It returns false when no match is found. The window end is cleared first, so a failed lookup
    /// leaves an empty window. Only the last directory name in the path is used, and the first
    /// directory in table order with that name (ignoring case) is the one searched.
    /// </summary>
    public static bool LoadWrap(BigFile bigFile, string fnamePath)
    {
        CultureInfo culture = new CultureInfo("en-US");
        bigFile.byteArray.arrayGroupEnd = 0;

        // Drops everything up to and including nodeStartName and the one character after it, which
        // is taken to be the separator.
        int index = fnamePath.IndexOf(bigFile.nodeStartName);
        if (index > -1)
        {
            fnamePath = fnamePath.Remove(0, index + bigFile.nodeStartName.Length + 1);
        }

        // the last folder in the path is the directory to search in
        bool found = false;
        string dirName = bigFile.nodeStartName;
        // Keeps only the last directory segment. With hashStr as the separator, a remainder of
        // Sub, then walk.ext gives dirName Sub. A bare walk.ext keeps dirName as nodeStartName.
        while (found == false)
        {
            index = fnamePath.IndexOf(FileMan.hashStr);
            if (index > -1)
            {
                dirName = fnamePath.Substring(0, index);
                fnamePath = fnamePath.Remove(0, index + 1);
            }
            else
            {
                found = true;
            }
        }
        // Table names were stored without extension, so the extension is removed before comparing.
        fnamePath = Path.GetFileNameWithoutExtension(fnamePath);

        found = false;
        DirGroup workingDirGroup = bigFile.dirGroup;
        while (found == false && workingDirGroup != null)
        {
            if (String.Compare(workingDirGroup.dirName, dirName, StringComparison.OrdinalIgnoreCase) == 0)
            {
                found = true;
            }
            else
            {
                workingDirGroup = workingDirGroup.next;
            }
        }

        if (found == true)
        {
            FileGroup workingFileGroup = workingDirGroup.fileGroup;
            bool foundFile = false;
            while (workingFileGroup != null && foundFile == false)
            {
                if (String.Compare(workingFileGroup.fileName, fnamePath, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    foundFile = true;
                }
                else
                {
                    workingFileGroup = workingFileGroup.next;
                }
            }

            if (foundFile == true)
            {
                bigFile.byteArray.arrayCount = workingFileGroup.fileByteCount;
                bigFile.byteArray.arrayGroupEnd = workingFileGroup.fileByteStart + workingFileGroup.fileByteCount;
                bigFile.byteArray.arrayIndex = workingFileGroup.fileByteStart;
                return true;
            }
        }

        return false;
    }
}
