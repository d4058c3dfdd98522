/*
 * Rewrites a binary file so it starts with a "bytes:" header and a line holding the payload's byte
 * count. It also copies the rest of an open stream into a shared ByteArray buffer.
 */
using System;
using System.IO;
using EHelp;

public class ByteCounter
{
    static int byteArrayMax = 1048576;
    static int levelByteArrayMax = 1048576;

    //sloppy
    public static ByteArray byteArray = new ByteArray(byteArrayMax);

    public static ByteArray byteArrayLevel = new ByteArray(levelByteArrayMax);

    public static string countBytePrefix = "bytes:";

    public static string fname = Path.DirectorySeparatorChar + "ByteCountFileNames.txt";

    public static void CountBytes(string fnamePath)
    {
        Console.WriteLine("br.BaseStream.Length MAKES THIS OBSOLETE!");

        FileStream copyFS;

        copyFS = new FileStream(fnamePath, FileMode.Open, FileAccess.Read, FileShare.Read);
        BinaryReader br = new BinaryReader(copyFS);
        string prefix = AnimNode.ReadString(br);
        long offset = 0;
        long fZeroStart;
        // A header written by an earlier run is skipped, so the count covers only the payload.
        // Without the prefix, offset stays 0.
        if (prefix == countBytePrefix)
        {
            fZeroStart = AnimNode.ReadLong(br);
            offset = copyFS.Position;//end of fZeroStart
        }

        // Seeking to the end measures the payload, and seeking back to offset also undoes the
        // prefix read when no header matched. For example, a 500-byte unheaded file gives count
        // 500.
        copyFS.Seek(0, SeekOrigin.End);
        long count = copyFS.Position - offset;
        copyFS.Seek(offset, SeekOrigin.Begin);

        byte[] buffer = new byte[count];
        copyFS.Read(buffer, 0, buffer.Length);

        br.Close();

        using (FileStream fs = File.Create(fnamePath))
        {
            AnimNode.AddTextLine(fs, countBytePrefix);
            AnimNode.AddTextLine(fs, count.ToString());

            fs.Write(buffer, 0, buffer.Length);

            fs.Close();
        }
    }

    public static void ReadByteArray(ByteArray byteArray, BinaryReader br, string fnamePath)
    {
        // Everything from the reader's current position to the end is copied, so those remaining
        // bytes must fit in byteArray.array.
        long length = br.BaseStream.Length;
        byteArray.arrayIndex = 0;
        byteArray.arrayCount = length - br.BaseStream.Position;
        byteArray.arrayGroupEnd = (int)byteArray.arrayCount;
        br.BaseStream.Read(byteArray.array, 0, (int)byteArray.arrayCount);
        br.Close();//want to readfromfile in LevelRend in Game.. so close here
    }
}
