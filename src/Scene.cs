/*
 * Base scene node for the animation tree. It keeps a reference to the owning LowGame and a list of
 * texture file names, and leaves Draw, Save, Load and FindJoint empty for subclasses to fill.
 */
using System;
using System.Collections.Generic;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Input;    //Gamepad
using Microsoft.Xna.Framework.Content;
using System.IO;
using System.Runtime.InteropServices;   //Marshal

public class Scene : AnimNode
{
    public static float oldfileVersion = 0;

    public LowGame editor;

    public float fileVersion = 0.1f;

    protected List<TextureFileName> textureFileList;

    public Scene( LowGame newGame, string nodeName )
        : base( nodeName )
    {
        editor = newGame;
        textureFileList = new List<TextureFileName>();
    }//constructor

    public override void Draw(GraphicsDeviceManager graphics, CamInfo camInfo)
    {
    }//Draw

    public virtual void Save( FileStream fs )
    {
    }//Save

    public virtual void Load(ByteArray sr, ContentManager contentMan )
    {
    }//Load

    /// <summary>
    /// Walks the list to the given index and returns that entry's file name. A negative or
    /// too-large index returns an empty string.
    /// </summary>
    public string GetSkinPath(int getIndex)
    {
        int index = 0;
        foreach (TextureFileName tFile in textureFileList)
        {
            if (getIndex == index)
            {
                return tFile.fileName;
            }//if
            index++;
        }//foreach tex

        return String.Empty;
    }//GetSkinPath

    /// <summary>
    /// Empty here, so joint stays as the caller passed it; the quad Rebind methods then store a
    /// null joint.
    /// </summary>
    public virtual void FindJoint(int id, ref AnimNode joint)
    {
    }//FindJoint
}//Scene
