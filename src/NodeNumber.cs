/*
 * Handles a numeric suffix after the "__" mark in names: SetStringNumber reads it with FindNumber,
 * adds one and rewrites it with SetNumber, so "Arm__2" becomes "Arm__3" and "Arm" becomes
 * "Arm__2".
 */
using System;
using System.Collections.Generic;
using Microsoft.Xna.Framework;

// When something is named "XXXXX__1", then its holding a number followed by variations of how to display
// Applicable to AnimNode and AnimChannelList
public class NodeNumber
{
    // Used for variations of sharethers
    protected static string mark = "__";
    protected static int markLength = mark.Length;

    /// <summary>
    /// Returns 1 when there is no mark or the text after it holds a letter; text that still fails
    /// to parse, such as an empty suffix, sets AnimNode.readFailed and also returns 1.
    /// </summary>
    protected static int FindNumber(string tempName)
    {
        int ret = 1;
        int index = tempName.IndexOf(mark);
        if (index > -1)
        {
            string suffix = tempName.Substring(index + markLength);
            suffix = suffix.ToLower();
            char[] suffixChars = suffix.ToCharArray();
            for (int i = 0; i < suffixChars.Length; i++)
            {
                if (suffixChars[i] >= 'a' && suffixChars[i] <= 'z')
                {
                    return 1;
                }
            }

            try
            {
                ret = Convert.ToInt32(suffix);
            }
            catch (Exception)
            {
                AnimNode.readFailed = true;
            }
        }
        return ret;
    }

    protected static void SetNumber(ref string tempName, int number)
    {
        // Drops everything from the first mark on, including any later text, before appending the
        // new number.
        int index = tempName.IndexOf(mark);
        if (index > -1)
        {
            tempName = tempName.Remove(index, tempName.Length - index);
        }
        tempName = tempName + mark + number.ToString();
    }

    public static string SetStringNumber(string copyFrom)
    {
        int number = FindNumber(copyFrom);
        number++;
        string setName = copyFrom;
        SetNumber(ref setName, number);
        return setName;
    }
}
