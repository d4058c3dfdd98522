/*
 * Watches one save key and reports each new press so the caller can save. With Shift held and a
 * file set, it first rewrites saveStr to a numbered copy in the same folder, such as walk__2.
 * UpdateIteration reads the counter back from a file name's __N suffix, and Update relies on that
 * counter to know whether there is a suffix to replace.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;
using Microsoft.Xna.Framework.Content;

public class EasySaver
{
    protected Keys selectKey;
    protected LowGame editor;
    protected string iterationMark = "__";
    public int iteration = 1;

    public EasySaver(LowGame newEditor, Keys newKey)
    {
        editor = newEditor;
        selectKey = newKey;
    }
    /// <summary>
    /// Returns true on every new press of selectKey, even when no file is set or saveStr is left
    /// unchanged. newPathOnly is the full directory with its trailing separator, so the copy lands
    /// beside the original.
    /// </summary>
    public bool Update(bool currentFileSet, ref string saveStr)
    {
        bool ret = false;
        if (editor.NewKeyPressed(selectKey))
        {
            if (currentFileSet)
            {
                //autoiterate
                if (Keyboard.GetState().IsKeyDown(Keys.LeftShift) || Keyboard.GetState().IsKeyDown(Keys.RightShift))
                {
                    string extension = Path.GetExtension(saveStr);
                    string filename = Path.GetFileName(saveStr);
                    string filenameNoExt = Path.GetFileNameWithoutExtension(saveStr);
                    string newPath = Path.GetFullPath(saveStr);
                    string newPathOnly = newPath.Substring(0, newPath.Length - filename.Length);

                    // Later copies replace the existing "__N" suffix, so "walk__3" becomes
                    // "walk__4". Only a trailing mark with a positive number is taken off.
                    if (iteration > 1)
                    {
                        int markStart = filenameNoExt.LastIndexOf(iterationMark);
                        int markFinish = filenameNoExt.Length;
                        int markNum;
                        if (markStart > -1 && int.TryParse(filenameNoExt.Substring(markStart + iterationMark.Length), out markNum) && markNum > 0)
                        {
                            filenameNoExt = filenameNoExt.Remove(markStart, markFinish - markStart);
                        }
                    }
                    iteration++;
                    filenameNoExt += iterationMark + iteration.ToString();
                    saveStr = newPathOnly + filenameNoExt + extension;
                }
            }
            return true;
        }
        return ret;
    }
    /// <summary>
    /// Sets iteration from the number after the last "__". walk__7 gives 7, while walk, walk__x and
    /// walk__0 all give 1.
    /// </summary>
    public void UpdateIteration(string pathName)
    {
        string filenameNoExt = Path.GetFileNameWithoutExtension(pathName);
        iteration = 1;
        int markStart = filenameNoExt.LastIndexOf(iterationMark);
        if (markStart > -1)
        {
            string iterationNumStr = filenameNoExt.Substring(markStart);
            iterationNumStr = iterationNumStr.Remove(0, iterationMark.Length);
            int iterationNum;
            if (int.TryParse(iterationNumStr, out iterationNum) && iterationNum > 0)
            {
                iteration = iterationNum;
            }
        }
    }
}
