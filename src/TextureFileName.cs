/*
 * Wraps a single path string, stored unchanged from the constructor argument.
 */
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Audio;
using Microsoft.Xna.Framework.Input;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Content;
using EHelp;

public class TextureFileName
{
    public string fileName;
    
	public TextureFileName(string newPath)
	{
        fileName = newPath;
	}
}
