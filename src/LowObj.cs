/*
 * Base class for game objects: each instance takes the next value of a static counter as its id,
 * and the virtual update, draw, copy, load and save hooks do nothing by default. Static helpers
 * write UTF-8 text lines to a FileStream and read floats, ints and bools back through AnimNode's
 * parsing routines, one value per line. AddTextLineFloat shortens a float's text to a fixed number
 * of fractional characters before writing it.
 */
using System;
using System.Text;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Content;
using System.Diagnostics;
using System.IO;

public class LowObj
{
    public static int objIdNum = 0;

    public int id;

    public virtual bool DrawFinished { get { return true; } set { } }

    public virtual void Copy(LowObj obj)
    {
    }

    public virtual Vector2 Pos { get { return Vector2.Zero; } set { } }
    public virtual float Alpha { get { return 1.0f; } set { } }

    public LowObj()
    {
        id = objIdNum;
        objIdNum++;
    }

    public virtual void PostLoad()
    {
    }

    /// <summary>
    /// Decrements the shared counter so the id just issued can be given out again; this object's
    /// own id is not changed.
    /// </summary>
    public void RecoverId()
    {
        objIdNum--;
    }

    /// <summary>
    /// On failure, prints the message with the caller's stack frame (frame 1) to the console, then
    /// throws.
    /// </summary>
    public static void ASSERT_LOW(bool condition, string message)
    {
        if(!condition)
        {
            StackTrace trace = new StackTrace(true);
            string stackString = "\nStack: " + trace.GetFrame(1).ToString();
            
            string fullMess = message + stackString;
            Console.WriteLine(fullMess);
            
            throw new Exception(fullMess);
        }
    }

    public virtual void Update(FrameTime frameTime, int newThreadIndex)
    {
    }

    public virtual void Update(GameMouse gameMouse, GraphicsDeviceManager graphics, FrameTime frameTime)
    {
    }

    public virtual void PostUpdate(FrameTime frameTime)
    {
    }

    public virtual void Draw(GraphicsDeviceManager graphics, DebugDraw ddraw, CamInfo camInfo)
    {
    }

    public virtual void PostDraw()
    {
    }

    public static void AddText(FileStream fs, string value)
    {
        // GetBytes emits no byte-order mark, so only the text bytes are written.
        byte[] info = new UTF8Encoding(true).GetBytes(value);
        fs.Write(info, 0, info.Length);
    }

    public static void AddTextLine(FileStream fs, string value)
    {
        string valueLine = value + "\n";
        byte[] info = new UTF8Encoding(true).GetBytes(valueLine);
        fs.Write(info, 0, info.Length);
    }

    /// <summary>
    /// Copies source up to and including the first newline byte (10) into a new dest array, so
    /// buffer bytes after the line end are not written.
    /// </summary>
    private static void StripEndOfBytes(ref byte[] dest, byte[] source)
    {
        int ln = 0;
        while (source[ln]!= 10 && ln < source.Length)
        {
            ++ln;
        }
        dest = new byte[ln + 1];
        int n = 0;
        while(n < dest.Length)
        {
            dest[n] = source[n];
            ++n;
        }
    }

    public static void AddTextLineFloat(FileStream fs, string value)
    {
        char[] readChars = value.ToCharArray();
        int len = readChars.Length;
        // The exponent from AnimNode.FindExponent picks the path: above 1 the string is written
        // unchanged, and below minus floatPrecisionDigitCount the value becomes "0".
        int exponent = AnimNode.FindExponent(readChars, ref len);
        if (exponent > 1)
        {
            AddTextLine(fs, value);
            return;
        }
        if (exponent < -floatPrecisionDigitCount)
        { value = "0"; }
        
        string valueLine = value + "\n";
        byte[] origInfo = new UTF8Encoding(true).GetBytes(valueLine);
        byte[] info = AnimNode.RemoveSlashR(origInfo);
        // fixedInfo is the output buffer. Trimmed bytes are copied to its front, and
        // StripEndOfBytes later cuts it at the newline.
        byte[] fixedInfo = new UTF8Encoding(true).GetBytes(valueLine);
        int k = 0;
        int j = 0;
        int i = 0;
        if (info[k] == '-')
        {
            fixedInfo[j] = info[k];
            ++k;
            ++j;
        }
        // A leading zero is dropped, so "0.5" is written as ".5" and "-0.5" as "-.5".
        if (info[k] == '0')
        {
            ++k;
        }
        while (info[k] != '.' && info[k] != ',' && info[k] != '\n')
        {
            fixedInfo[j] = info[k];
            ++k;
            ++j;
        }

        if (info[k] == '.' || info[k] == ',')
        {
            i = 0;
            // The loop copies the separator plus three digits, and the next step copies one more
            // byte, so "1.23456" is written as "1.2345".
            while (i < floatPrecisionDigitCount && info[k] != '\n')
            {
                fixedInfo[j] = info[k];
                ++k;
                ++j;
                ++i;
            }
        }

        // Copies the byte the loop stopped on: the newline for short values, or the next digit
        // when the value was cut.
        if(k < info.Length && j < fixedInfo.Length)
        {
            fixedInfo[j] = info[k];
            ++j;
        }

        if(j < fixedInfo.Length)
        { fixedInfo[j] = (byte)'\n'; }

        string debString = "";
        int w = 0;
        while (w < j && fixedInfo[w] != '\n')
        {
            debString += (char)fixedInfo[w];
            ++w;
        }

        // When the trimmed text parses to zero, a plain "0" line is written instead of forms such
        // as ".0000" left by trimming "0.00001".
        float debFloat = AnimNode.BuildFloat(debString.ToCharArray(), w);
        if (debFloat == 0f)
        {
            string newZeroLine = "0\n";
            byte[] zeroInfo = new UTF8Encoding(true).GetBytes(newZeroLine);
            fs.Write(zeroInfo, 0, zeroInfo.Length);
        }
        else
        {
            byte[] strippedInfo = null;
            StripEndOfBytes(ref strippedInfo, fixedInfo);
            fs.Write(strippedInfo, 0, strippedInfo.Length);
        }
    }

    public static void WriteBool(FileStream fs, bool pval)
    {
        if(pval)
        { AddTextLine(fs, AnimNode.trueStringShort); }
        else
        { AddTextLine(fs, AnimNode.falseStringShort); }
    }

    /// <summary>
    /// Parses AnimNode's shared readChars buffer for the rlen characters that ReadBytes reports;
    /// ReadInt works the same way.
    /// </summary>
    public static float ReadFloat(ByteArray sr)
    {
        int rlen = 0;
        AnimNode.ReadBytes(sr, ref rlen);
        return AnimNode.BuildFloat(AnimNode.readChars, rlen);
    }

    public static int ReadInt(ByteArray sr)
    {
        int rlen = 0;
        AnimNode.ReadBytes(sr, ref rlen);
        return AnimNode.BuildInt(AnimNode.readChars, rlen);
    }

    public static bool ReadBool(ByteArray sr)
    {
        int rlen = 0; char[] bchars = AnimNode.ReadBytes(sr, ref rlen);
        // Any first character other than AnimNode.falseChar reads as true, matching WriteBool's
        // short strings.
        if (bchars[0] == AnimNode.falseChar)
        { return false; }
        else { return true; }
    }

    /// <summary>
    /// Names index positions into loadDefaults.
    /// </summary>
    public enum LOAD_DEFAULT : int
    {
        ANGLE = 0,
        SCALE_X,
        SCALE_Y,
        RED,
        GREEN,
        BLUE,
        ALPHA,
        DEPTH,
        DEPTHY,
        HIT_FLAGS,
        DIFF_FLAGS
    }

    public static int[] loadDefaults = new int[] { 0, 1, 1, 1, 1, 1, 1, 0, 1, 0, 7 };

    /// <summary>
    /// Sets AddTextLineFloat's trim length and its small-exponent threshold.
    /// </summary>
    public static int floatPrecisionDigitCount = 4;

    public virtual void Save(FileStream fs, float version)
    { }

    public virtual void Load(ByteArray sr, float version, ContentManager contentMan)
    { }
}
