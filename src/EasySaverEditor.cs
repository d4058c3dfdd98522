/*
 * Handles a save hotkey for the editor's scene. On a new press with a current file set, it calls
 * SaveSceneOnly under the current name or, with Shift held, under a numbered copy built the same
 * way as in EasySaver. iteration counts the copies, and UpdateIteration reads it back from a file
 * name's __N suffix so that Update knows whether there is a suffix to replace.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;
using Microsoft.Xna.Framework.Content;

public class EasySaverEditor
{
    protected Keys selectKey;
    protected LowGame editor;
    protected string iterationMark = "__";
    public int iteration = 1;

    public EasySaverEditor(LowGame newEditor, Keys newKey)
    {
        editor = newEditor;
        selectKey = newKey;
    }
    /// <summary>
    /// Returns true on every new press of selectKey, including when no file is set and nothing is
    /// saved. The Shift path saves the copy but leaves editor.currentFileName as it was, so later
    /// Shift presses keep deriving names from the same file: walk.anim gives walk__2.anim, then
    /// walk__3.anim.
    /// </summary>
    public bool Update()
    {
        bool ret = false;
        if (editor.NewKeyPressed(selectKey))
        {
            if (editor.currentFileSet)
            {
                //autoiterate
                if (Keyboard.GetState().IsKeyDown(Keys.LeftShift) || Keyboard.GetState().IsKeyDown(Keys.RightShift))
                {
                    string extension = Path.GetExtension(editor.currentFileName.Text);
                    string filename = Path.GetFileName(editor.currentFileName.Text);
                    string filenameNoExt = Path.GetFileNameWithoutExtension(editor.currentFileName.Text);
                    string newPath = Path.GetFullPath(editor.currentFileName.Text);
                    string newPathOnly = newPath.Substring(0, newPath.Length - filename.Length);

                    // On later copies, a trailing "__N" with a positive number is dropped before
                    // the new number is added. For example, "walk__3" becomes "walk__4".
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
                    string saveStr = newPathOnly + filenameNoExt + extension;
                    editor.SaveSceneOnly(saveStr);
                }
                else
                {
                    editor.SaveSceneOnly(editor.currentFileName.Text);
                }
            }
            return true;
        }
        return ret;
    }
    /// <summary>
    /// Uses the same parsing as EasySaver.UpdateIteration. walk__7 gives 7, and a missing,
    /// non-numeric or non-positive suffix gives 1.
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
