/*
 * Represents one textured, tinted sprite node in the animation scene graph. Its angle, scale, tint
 * and alpha combine with a bound joint's draw values when a joint is set, and the setters ignore
 * writes while bound. Draw and DrawDynamics compare the quad's texture and blend against static
 * last-used values and rewind the shared vertex batch when they differ or the batch is full;
 * SetStaticBlendMode restarts the LowGame sprite batch with a cached BlendState. InitGraphics
 * allocates the per-quad vertex arrays before loading the texture, because the load runs
 * ConvertUVsToSourceRect, which writes into them. Save writes one text line per field, and Load
 * reads the same fields back in order after the node type.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Graphics;
using Microsoft.Xna.Framework.Graphics.PackedVector;
using Microsoft.Xna.Framework.Content;
using GameHelp;

/// <summary>
/// Each instance takes its id from the static counter nodeIdNum when constructed. The static fields
/// below are shared by every quad and hold the last graphics state sent to the sprite batch.
/// </summary>
public class Quad : AnimNode
  {
    /// <summary>
    /// Only the top-left corner is tracked, so every per-vertex array sized by MAX holds one entry
    /// and each loop over MAX runs once.
    /// </summary>
    public enum VERT_ORDER
    {
        TOP_LEFT = 0,
        MAX = 1,
    }

    /// <summary>
    /// Viewport size in pixels, overwritten by every quad's InitGraphics.
    /// </summary>
    public static Vector2 graphicsSize;

    public static float aspectRatio = 1f;
    /// <summary>
    /// Passed to AnimNode.DepthMod in SetVertsDynamics to adjust the camera offset before the
    /// corners are placed.
    /// </summary>
    public static float staticDepth = 0f;
    public static float staticDepthY = 1f;
    public string fileName = string.Empty;
    /// <summary>
    /// Blend last given to the sprite batch; Draw and DrawDynamics rewind the vertex batch when a
    /// quad's blend differs from it.
    /// </summary>
    public static Blend staticBlendMode = Blend.Zero;
    /// <summary>
    /// Keyed by destination blend; entries are never removed, so there is at most one state per
    /// Blend value.
    /// </summary>
    static Dictionary<Blend, BlendState> blendStates = new Dictionary<Blend, BlendState>();
    /// <summary>
    /// Texture of the last drawn quad, compared by reference with the next quad's texture to decide
    /// whether to rewind the batch.
    /// </summary>
    public static Texture staticTexture = null;
    protected static Vector3 staticTint = Vector3.One;
    protected static float staticAlpha = -1f;
    public static float saturationMult = 4f;

    /// <summary>
    /// Written as an integer at the start of Save.
    /// </summary>
    public AnimNode.NodeType nodeType;

    protected Scene drawNode;
          public Scene DrawNode
          {
            get { return drawNode; }
            set { drawNode = value; }
          }

    /// <summary>
    /// Local corner offset in pixels, set by ConvertUVsToSourceRect to minus half the source width
    /// and plus half its height.
    /// </summary>
    protected Vector2[] vertPos;
    protected Vector2[] preCamDrawVertPos = new Vector2[(int)VERT_ORDER.MAX]; // World positions without the Camera affecting them
    protected Vector2[] drawVertPos = new Vector2[(int)VERT_ORDER.MAX]; // World positions including the Camera
    protected Vector2 worldPos;

    /// <summary>
    /// Position, scale and angle handed to SpriteBatch.Draw and read by GatherVertExtents.
    /// spriteScale starts at zero, so until these are set a quad draws at zero size.
    /// </summary>
    protected Vector2 spritePos = Vector2.Zero;
    protected Vector2 spriteScale = Vector2.Zero;
    protected float spriteAngle = 0f;
    /// <summary>
    /// Half the texture's pixel size, replaced whenever SetTexture gets a non-null texture. The 100
    /// by 100 default stays until then, and HalfSize multiplies this by Scale.
    /// </summary>
    protected Vector2 halfSize = new Vector2(100f, 100f);

    /// <summary>
    /// Corner read by GatherVertExtents after SetVerts, as the top-left from which the four
    /// bounding corners are built.
    /// </summary>
    protected Vector2[] bindTestVertPos;
    protected JointSpaceInfo[] vertOffset; // Position of the world / screen verts in Joint space. IE their position offset from the Joint.
    /// <summary>
    /// quadBindDrawLen is the fraction of the joint-to-quad line that DebugDrawConnect draws, and
    /// quadBindDrawSize is the side of its end marker.
    /// </summary>
    static private float quadBindDrawLen = 0.5f;
    static private float quadBindDrawSize = 3f;
    static protected Vector3[] setVertsUse = new Vector3[4]; // The four corners of a dynamic quad; sprite quads use only the first.

          /// <summary>
          /// fileName must be set before InitGraphics, because InitializeEffect passes it as the
          /// partial path for the texture load. The id comes from the static counter, so each
          /// constructed quad gets the next number, starting at zero.
          /// </summary>
          public Quad(Scene newDrawNode, Vector2 startPos, string nodeName, GraphicsDeviceManager graphics, string newFileName, string loadFilePathName, ContentManager contentMan, FileMan fileMan, Matrix worldMatrix, Matrix viewMatrix, Matrix projectionMatrix)
              : base(nodeName)
          {
              fileName = newFileName;
              drawNode = newDrawNode;
              InitGraphics(graphics, loadFilePathName, contentMan, fileMan, worldMatrix, viewMatrix, projectionMatrix);
              Pos = startPos;
              Scale = new Vector2(1f, 1f);
              id = nodeIdNum;
              nodeIdNum++;
          }

          public Vector2 WorldPos
          {
            get { return worldPos; }
          }

          /// <summary>
          /// With two joints this is the mean of the pre-camera corners, which with one corner is
          /// just that corner. With one joint it is DrawPos plus the first joint-space offset,
          /// scaled and turned by the joint. With no joint it is DrawPos. Example: joint scale
          /// (2,2), angle 0 and offset (3,1) add (6,2) to DrawPos.
          /// </summary>
          public Vector2 DebugDrawPos
          {
            get { 
            
                  Vector2 debugPos = Vector2.Zero;
                  // If There's a TWO Joints ahhh force them in line

                  if (BindJointTwo != null)
                    {
                        Vector2 averageWorldPos = Vector2.Zero;
                        for (int i = 0; i < preCamDrawVertPos.Length; i++)
                          {
                            averageWorldPos += this.preCamDrawVertPos[i];
                          }
                        averageWorldPos /= this.preCamDrawVertPos.Length;
                    
                        return averageWorldPos;
                    }
                    else
                    {
                        // On has a main JOINT
                        if( bindJoint != null )
                          {
                              debugPos = MathHelp.RotateVector(bindJoint.drawInfo.scale * this.vertOffset[0].pos, bindJoint.drawInfo.angle);			                        
                          }

                        return DrawPos + debugPos;
                    } // end else
            }
          }
          /// <summary>
          /// Local scale times the bound joint's draw scale, the same value Scale returns while
          /// bound.
          /// </summary>
          public Vector2 DebugDrawScale
          {
            get { 
                
                Vector2 debugScale = scale;
                if( bindJoint != null ){
 	            debugScale = scale * bindJoint.drawInfo.scale;
                  }
                  
                return debugScale;
                  
              }
          }
          /// <summary>
          /// Scale as in DebugDrawScale times the texture half size. Example: a 64-pixel-wide
          /// texture at local scale 1 and joint scale 2 gives an X half size of 64.
          /// </summary>
          public Vector2 DebugHalfSizeVec
          {
            get {
                  
                  Vector2 debugScale = scale;
                  if( bindJoint != null ){
                debugScale = scale * bindJoint.drawInfo.scale;
                      }
                  
                   return debugScale * halfSize;
                }
          }

          /// <summary>
          /// Changes the local position directly; Pos has no binding guard, unlike Angle and Scale.
          /// </summary>
          public void AddToPos( Vector2 addVec ) { pos += addVec; }
          public override Vector2 Pos 
          {
            get { return pos; }
            set { pos = value; }
          }
          /// <summary>
          /// Adds to the local angle even while bound, whereas the Angle setter drops writes then.
          /// </summary>
          public void AddToAngle( float addAngle ) 
          {   
              angle += addAngle;
          }
          /// <summary>
          /// While bound, reads return the local angle plus the joint's draw angle and writes are
          /// dropped. Example: local 0.5 with joint angle 1 reads 1.5.
          /// </summary>
          public override float Angle
          {
            get {
                  if (bindJoint != null)
                    {
                        return angle + bindJoint.drawInfo.angle;
                  }
                  else
                  {   return angle; }
            }
            set { if( bindJoint == null ){   angle = value; }   }
          }

          /// <summary>
          /// AddToScale and IgnoreBindingMultiplyScale both change the stored local scale even
          /// while bound, bypassing the Scale setter's guard.
          /// </summary>
          public void AddToScale( Vector2 addVec ) { scale += addVec; }
          public void IgnoreBindingMultiplyScale( Vector2 multScale ) { scale = multScale * scale; }
          public override Vector2 Scale
          {
            get 
                {
                    if (bindJoint != null)
                    {
                        Vector2 mult;
                        // When bound, scale is the component-wise product of the local scale and
                        // the joint's draw scale, as DebugDrawScale gives. The setter below ignores
                        // writes while a joint is bound.
                        Vector2.Multiply(ref scale, ref bindJoint.drawInfo.scale, out mult);
                        return mult;
                    }
                    else
                    {   return scale;    }
                }
            set { if (bindJoint == null)
                    {   scale = value;   }   }
          }

          /// <summary>
          /// While bound, the joint's tint is added, not multiplied. Local (1,1,1) plus joint
          /// (0.2,0,0) reads (1.2,1,1); SetVertsDynamics clamps such sums to 0..1 before packing.
          /// </summary>
          public override Vector3 Tint{
             get {
                  if (bindJoint != null)
                  {   Vector3 sum;   
                      Vector3.Add(ref tint, ref bindJoint.drawInfo.tint, out sum);
                      return sum; 
                  }
                  else
                  {   return tint;}
             }
             set { if( bindJoint == null ){   tint = value; }   }
            }

          /// <summary>
          /// Red, Green and Blue follow the same rule as Tint for one component each: the joint's
          /// component is added when bound, and writes are ignored when bound. The AddTo methods
          /// change this field directly.
          /// </summary>
          protected Vector3 tint = Vector3.One;
          public void AddToRed( float addFloat ) { tint.X += addFloat; }
          public virtual float Red
          {
            get {
                  if (bindJoint != null)
                    {   
                        return tint.X + bindJoint.drawInfo.tint.X ;
                  }
                  else
                  {   return tint.X;    }
            }
            set { if (bindJoint == null)
                    {   tint.X = value;   }   }
          }

          public void AddToGreen(float addFloat) { tint.Y += addFloat; }
          public virtual float Green
          {
            get {
                  if (bindJoint != null)
                    {   
                        return tint.Y + bindJoint.drawInfo.tint.Y ;
                  }
                  else
                  {   return tint.Y;    }
            }
            set { if (bindJoint == null)
                    {   tint.Y = value;   }   }
          }

          public void AddToBlue(float addFloat) { tint.Z += addFloat; }
          public virtual float Blue
          {
            get {
                  if (bindJoint != null)
                    {   
                        return tint.Z + bindJoint.drawInfo.tint.Z ;
                  }
                  else
                  {   return tint.Z;    }
            }
            set { if (bindJoint == null)
                    {   tint.Z = value;   }   }
          }

          protected float alpha = 1f;
          public void AddToAlpha( float addFloat ) { alpha += addFloat; }
          /// <summary>
          /// Same rule as Tint: local alpha 0.8 with joint alpha 0.1 reads 0.9 while bound.
          /// </summary>
          public override float Alpha
          {
            get {
                  if (bindJoint != null)
                    {   
                        return alpha + bindJoint.drawInfo.alpha ;
                  }
                  else
                  {   return alpha;    }
            }
            set { if (bindJoint == null)
                    {   alpha = value;   }   }
          }

          /// <summary>
          /// Compared with staticBlendMode in Draw to decide a batch rewind, then handed to
          /// SetStaticBlendMode as the destination blend.
          /// </summary>
          protected Blend blendMode = Blend.InverseSourceAlpha;
          public Blend BlendMode { get { return blendMode; } set { blendMode = value; } }

          /// <summary>
          /// A quad counts as drawn only when its own flag is on and each joint it is bound to is
          /// drawn too; the setter writes only the quad's own flag.
          /// </summary>
          public override bool DrawOn
          {
              get { return ( drawOn && (BindJoint == null || BindJoint.DrawOn) && (BindJointTwo == null || BindJointTwo.DrawOn)  ); }
              set { base.DrawOn = value; }
          }

          /// <summary>
          /// UV bounds within the texture, 0 to 1. ConvertUVsToSourceRect turns them into the pixel
          /// sourceRect used for drawing, hit testing and the debug axes.
          /// </summary>
          public Vector2 uvMin = Vector2.Zero;
          public Vector2 uvMax = Vector2.One;
          public Rectangle sourceRect = new Rectangle();

          public float uvAngle = 0f;
          /// <summary>
          /// Guards the old-format scale correction so it is applied once per quad, although
          /// ConvertUVsToSourceRect runs again on each texture set and copy.
          /// </summary>
          private bool didVertConversion = false;
          /// <summary>
          /// Example: a 256 by 128 texture with uvMin (0.25,0) and uvMax (0.75,0.5) gives rect X
          /// 64, Y 0, width 128, height 64, and corner (-64, 32). The int casts truncate pixel
          /// values. While texture is null nothing changes, so the rect keeps its previous value.
          /// </summary>
          public void ConvertUVsToSourceRect()
          {
              if( texture != null ){
                  
                      sourceRect.X = (int)(uvMin.X * texture.Width);
                      sourceRect.Y = (int)(uvMin.Y * texture.Height);
                      sourceRect.Width = (int)((uvMax.X - uvMin.X)  * texture.Width);
                      sourceRect.Height = (int)((uvMax.Y - uvMin.Y) * texture.Height);
                      
                      Vector2 startScale = Vector2.One;

                      // For old-format files, the scale is multiplied by how many whole times the
                      // rect fits in the texture, (2,2) in the example above. Integer division
                      // truncates, so a width of 256 over 100 gives 2.
                      if( AnimNode.currentLoadVersionOld )
                        {   if( didVertConversion == false )
                                {
                                    didVertConversion = true; 
                                    scale *= new Vector2( (int)(texture.Width/sourceRect.Width), (int)(texture.Height/sourceRect.Height) );
                                }
                        }
              
                      // startScale is one, so size is half the source rectangle.
                      Vector2 size = startScale * new Vector2(sourceRect.Width * 0.5f, sourceRect.Height * 0.5f);
                     
                      // The top edge has positive Y, so in this space Y points up.
                      vertPos[(int)VERT_ORDER.TOP_LEFT] = new Vector2( -size.X, size.Y );
              }

          }

          /// <summary>
          /// Tint and Alpha go through their setters, so they are not copied while this quad is
          /// bound. They also read the source's getters, which include the source joint's values if
          /// it is bound. The texture is not copied, so ConvertUVsToSourceRect uses this quad's own
          /// texture with the source's UVs.
          /// </summary>
          public override void Copy(AnimNode node)
            {
                  Quad cnode = (Quad)node;

                    pos = cnode.pos;
                    angle = cnode.angle;
                    scale = cnode.scale;
                    Tint = cnode.Tint;
                    Alpha = cnode.Alpha;
                    fileName = cnode.fileName;
                    uvMax = cnode.uvMax;
                    uvMin = cnode.uvMin;
                    uvAngle = cnode.uvAngle;
                    ConvertUVsToSourceRect();
                    blendMode = cnode.BlendMode;

                // Copies each joint-space corner offset in place; vertOffset must already exist
                // from InitGraphics.
                for (int i = 0; i < (int)VERT_ORDER.MAX; i++)
                  {
                      vertOffset[i].Set( cnode.vertOffset[i] );
                  }
            }

          /// <summary>
          /// Like Copy, but leaves alpha, fileName and the joint-space offsets unchanged.
          /// </summary>
          public void ChunkCopy(AnimNode node)
            {
                  Quad cnode = (Quad)node;

                    pos = cnode.pos;
                    angle = cnode.angle;
                    scale = cnode.scale;
                    Tint = cnode.Tint;
                    uvMax = cnode.uvMax;
                    uvMin = cnode.uvMin;
                    uvAngle = cnode.uvAngle;
                    ConvertUVsToSourceRect();
                    blendMode = cnode.BlendMode;

            }

          /// <summary>
          /// Unlike Copy, this writes the tint and alpha fields directly, so they are taken even
          /// while this quad is bound. It also copies id, texture, texture index and the loaded
          /// joint ids, including each corner's loaded joint id.
          /// </summary>
          public void GameCopy(AnimNode node)
            {
                  Quad cnode = (Quad)node;

                    id = cnode.id;

                    pos = cnode.pos;
                    angle = cnode.angle;
                    scale = cnode.scale;
                    tint = cnode.Tint;
                    alpha = cnode.Alpha;
                    fileName = cnode.fileName;
                    uvMax = cnode.uvMax;
                    uvMin = cnode.uvMin;
                    uvAngle = cnode.uvAngle;
                    ConvertUVsToSourceRect();
                    blendMode = cnode.BlendMode;

                    texture = cnode.texture;
                    textureIndex = cnode.textureIndex;

                    LoadedBindJointId = cnode.LoadedBindJointId;
                    LoadedBindJointTwoId = cnode.LoadedBindJointTwoId;

                for (int i = 0; i < (int)VERT_ORDER.MAX; i++)
                  {
                      vertOffset[i].Set(cnode.vertOffset[i]);
                      vertOffset[i].loadedJointId = cnode.vertOffset[i].loadedJointId;
                  }
            }

          /// <summary>
          /// Hidden quads never hit. Otherwise the box uses the local angle and scale fields, not
          /// the bound joint's values.
          /// </summary>
          public override bool MouseTouching(GameMouse gameMouse, CamInfo camInfo)
            {
                    if (this.DrawOn)
                    {
                        CollHit collHit = new CollHit();
                        Vector2 screenPos = Editor.MouseScreenPos() ;
                        Vector2 realSize = camInfo.Zoom * scale * new Vector2(sourceRect.Width / 2, sourceRect.Height / 2);
                        // The hit box centre is the first pre-camera vertex moved by the rotated
                        // half extent (x, -y). The half extent and the mouse position are
                        // multiplied by zoom so they land in the same space. sourceRect sizes are
                        // halved with integer division, so odd sizes lose half a pixel.
                        return CollHelp.RectRectHit( preCamDrawVertPos[0] + MathHelp.RotateVector(new Vector2(realSize.X, -realSize.Y), angle), realSize, angle, screenPos * camInfo.Zoom,
                                                    gameMouse.halfSize, 0, false, collHit, LowGame.editorThreadIndex);
                    }

                    return false;
            }

          protected Texture2D texture;
          /// <summary>
          /// Index saved with the quad in place of the texture; Load restores only this index.
          /// </summary>
          public int TextureIndex { get { return textureIndex; } set { textureIndex = value; } }
          protected int textureIndex;
          /// <summary>
          /// Setting a texture also resets halfSize to half its pixel size and recomputes
          /// sourceRect and the corner. Setting null keeps the old halfSize and, because
          /// ConvertUVsToSourceRect skips a null texture, the old rect.
          /// </summary>
          public virtual Texture2D SetTexture
          {
              get { return texture; }
              set 
                { 
                    texture = value;
                    if (sharedEffect != null) {
                    AssignEffectTexture(texture); }
                    
                    if (value != null)
                      {   halfSize.X = 0.5f * value.Width; 
                          halfSize.Y = 0.5f * value.Height;
                      }
                    
                    ConvertUVsToSourceRect();
                }
          }

          private void AssignEffectTexture(Texture2D newTexture) {

           

          }
        

          protected int xDir = 1;
          public int Horiz { get { return xDir; } set { xDir = value; } }
          protected int yDir = 1;
          public int Vertical { get { return yDir; } set { yDir = value; } }

          /// <summary>
          /// Loads through FileMan with the content manager. Returns true even when the path is
          /// empty and nothing is loaded.
          /// </summary>
          public bool LoadTextureContent(GraphicsDeviceManager graphics, ContentManager contentMan, string newFilePath, string partialPathName, FileMan fileMan)
          {
              if (newFilePath != string.Empty)
              {
                  SetTexture = fileMan.LoadTexture(graphics, newFilePath, partialPathName, contentMan);


              }
              return true;
          }
          /// <summary>
          /// Loads a loose file, returning false with a console message when the file is missing or
          /// its extension is not exactly ".png". The test is case-sensitive, so ".PNG" is
          /// rejected.
          /// </summary>
          public bool LoadTexture(GraphicsDeviceManager graphics, ContentManager contentMan, string newFilePath, string partialPathName, FileMan fileMan)
          {
              if (newFilePath != string.Empty)
                {         
                    if (!File.Exists(newFilePath))
                    {
                        System.Console.WriteLine("file: {0} does not exist.", newFilePath);
                        return false;
                    }
                    string extension = Path.GetExtension(newFilePath);
                    if(extension != ".png" ){
                        System.Console.WriteLine("extension: {0} is not valid. Try *.png", extension);
                        return false;
                        }
                    // fileName changes only after both checks pass, so a failed load keeps the
                    // previous name.
                    fileName = partialPathName;

                    // texture is assigned here and again by the SetTexture setter, which also
                    // updates halfSize and sourceRect.
                    texture = fileMan.LoadTexture(graphics, newFilePath, partialPathName, contentMan);

                    SetTexture = texture;
                    return true;
                }
                else
                    return false;
          }



          /// <summary>
          /// A null content manager selects LoadTexture, with its existence and extension checks;
          /// otherwise LoadTextureContent is used. Both take this quad's fileName as the partial
          /// path.
          /// </summary>
          public void InitializeEffect(GraphicsDeviceManager graphics, string newFilePath, ContentManager contentMan, FileMan fileMan, Matrix worldMatrix, Matrix viewMatrix, Matrix projectionMatrix)
            {
            if (contentMan == null){
                LoadTexture(graphics, contentMan, newFilePath, fileName, fileMan);
            }
            else {
                LoadTextureContent(graphics, contentMan, newFilePath, fileName, fileMan);
            }


            // Static, so it is built once and shared by all quads.
            if (basicEffectVertexDeclaration == null) {
                    basicEffectVertexDeclaration =
                    new VertexDeclaration(VertexPositionColorTexture.VertexDeclaration.GetVertexElements());
                }
            }

            /// <summary>
            /// The per-quad arrays are allocated first because the texture load inside
            /// InitializeEffect calls ConvertUVsToSourceRect, which writes vertPos[0]. Each
            /// joint-space offset starts with a null joint and scale one.
            /// </summary>
            public virtual void InitGraphics(GraphicsDeviceManager graphics, string filePath, ContentManager contentMan, FileMan fileMan, Matrix worldMatrix, Matrix viewMatrix, Matrix projectionMatrix)
            {
                vertPos = new Vector2[(int)VERT_ORDER.MAX];
                bindTestVertPos = new Vector2[(int)VERT_ORDER.MAX];
                vertOffset = new JointSpaceInfo[(int)VERT_ORDER.MAX];
                for (int i = 0; i < (int)VERT_ORDER.MAX; i++)
                {
                    vertPos[i] = new Vector2(0, 0);
                    vertOffset[i] = new JointSpaceInfo((Joint)null);
                    vertOffset[i].scale = new Vector2(1, 1);
                }

                graphicsSize = new Vector2(graphics.GraphicsDevice.Viewport.Width, graphics.GraphicsDevice.Viewport.Height);

                InitializeEffect(graphics, filePath, contentMan, fileMan, worldMatrix, viewMatrix, projectionMatrix);

                // The vertex array and buffer are static: the first quad creates them with
                // vertexMax entries (300), all white at position one, and later quads reuse them.
                if (quadVertices == null)
                {
                    quadVertices = new VertexPositionColorTexture[vertexMax];
                    for (int i = 0; i < quadVertices.Length; i++)
                    {
                        quadVertices[i] = new VertexPositionColorTexture(Vector3.One, Color.White, Vector2.Zero);
                    }

                }
                if (vertexBuffer == null)
                {

                    vertexBuffer = new VertexBuffer(graphics.GraphicsDevice, typeof(VertexPositionColorTexture), quadVertices.Length, BufferUsage.None);

                }

                BEffect.ResetGraphics(graphics);
             }

            /// <summary>
            /// Adds the sprite's four corners to vertExtents. It depends on an override of SetVerts
            /// to fill bindTestVertPos and the sprite fields.
            /// </summary>
            public void GatherVertExtents(GraphicsDeviceManager graphics, CollExtents vertExtents)
            {
                

                 // Resets the shared batch so the quad's vertex starts at index zero.
                 vertexIndex = 0;

                // Zero offset and zoom one, so the corners come out without the camera applied.
                SetVerts(Vector2.Zero, 1);

                // The sprite's four world corners: from its top-left corner along its turned width
                // and height (the sprite's rows run down, against world +Y).
                Vector2 across = sourceRect.Width * spriteScale.X * MathHelp.AngToVector(-spriteAngle);
                Vector2 down = MathHelp.RotateVector(new Vector2(0, -sourceRect.Height * spriteScale.Y), -spriteAngle);
                CollHelp.GatherPointExtents(bindTestVertPos[0], vertExtents);
                CollHelp.GatherPointExtents(bindTestVertPos[0] + across, vertExtents);
                CollHelp.GatherPointExtents(bindTestVertPos[0] + down, vertExtents);
                CollHelp.GatherPointExtents(bindTestVertPos[0] + across + down, vertExtents);
            }

            /// <summary>
            /// Standard 2D rotation with cos and sin precomputed by the caller; Z passes through.
            /// Example: cos 0 and sin 1 turn (1,0,z) into (0,1,z).
            /// </summary>
            protected Vector3 RotateVerts(Vector3 vec, float cos, float sin)
            {
                Vector3 rotateVec = new Vector3();

                rotateVec.X = cos * vec.X - sin * vec.Y;
                rotateVec.Y = sin * vec.X + cos * vec.Y;
                rotateVec.Z = vec.Z;
                return rotateVec;
            }

            /// <summary>
            /// Scales X and Y about the origin and keeps Z. Any offset must already be in vec, as
            /// SetVertsDynamics adds it before calling.
            /// </summary>
            protected Vector3 ScaleVerts(Vector3 vec, Vector2 ofsPos, float scale)
            {
                Vector3 scaleVec = new Vector3();

                scaleVec.X = scale * vec.X;
                scaleVec.Y = scale * vec.Y;
                scaleVec.Z = vec.Z;
                return scaleVec;
            }

            // Override me for different behavior
            public virtual void SetVerts(Vector2 ofsPos, float zoom)
            {

            }

            // Override me for different behavior
            public virtual void SetVertsDynamics(Vector2[] startVerts, Vector3 useTint, float useAlpha, Vector2 ofsPos, float zoom)
            {
                Vector2 drawPos = Pos;

                // The offset is adjusted by DepthMod, then added to each input corner before
                // zooming. An adjusted offset (2,3) with corner (10,5) and zoom 2 gives (24,16).
                // startVerts needs at least four entries.
                ofsPos = AnimNode.DepthMod(ofsPos, staticDepth, staticDepthY);

            // All four corners go into the static setVertsUse, so its contents last only until the
            // next call by any quad.
            for (int i = 0; i < setVertsUse.Length; i++)
            {
                setVertsUse[i].X = startVerts[i].X + ofsPos.X;
                setVertsUse[i].Y = startVerts[i].Y + ofsPos.Y;
                setVertsUse[i] = ScaleVerts(setVertsUse[i], ofsPos, zoom);
            }

            // Only the first corner is kept per quad, once before and once after the camera
            // offset.
            for (int i = 0; i < (int)VERT_ORDER.MAX; i++)
            {
                // Zoomed but before the camera offset, as SetVerts keeps them.
                preCamDrawVertPos[i] = zoom * startVerts[i];

                drawVertPos[i].X = setVertsUse[i].X;
                drawVertPos[i].Y = setVertsUse[i].Y;
            }


            // Tints summed with a bound joint can exceed one; clamping keeps each channel within a
            // single byte.
            Vector3 baseTint = useTint;
            baseTint.X = MathHelper.Clamp(baseTint.X, 0, 1);
            baseTint.Y = MathHelper.Clamp(baseTint.Y, 0, 1);
            baseTint.Z = MathHelper.Clamp(baseTint.Z, 0, 1);
            useAlpha = MathHelper.Clamp(useAlpha, 0, 1);
            uint red = (uint)(baseTint.X * 0xFF);
            uint green = (uint)(baseTint.Y * 0xFF);
            uint blue = (uint)(baseTint.Z * 0xFF);
            uint alpha = (uint)(useAlpha * 0xFF);
            // Packs the clamped bytes as Color keeps them: alpha in bits 24-31, blue 16-23, green
            // 8-15 and red 0-7. Example: tint (1, 0.5, 0) with alpha 1 gives 255, 127, 0, 255 and
            // packed value 0xFF007FFF; the 127 comes from truncating 127.5.
            uint packedValue = (alpha << 24) | (blue << 16) | (green << 8) | red;


            // Appends six vertices, two triangles, at the shared vertexIndex: corners 0, 2, 1,
            // then 1, 2, 3. Corner 0 gets uvMin, 1 gets (max X, min Y), 2 gets (min X, max Y) and
            // 3 gets uvMax. DrawDynamics rewinds first when the index has reached vertexMax; 300
            // is a multiple of six, so it lands there exactly.
            quadVertices[vertexIndex].Position = setVertsUse[(int)VERT_ORDER.TOP_LEFT];
            quadVertices[vertexIndex].TextureCoordinate = new Vector2(uvMin.X, uvMin.Y);
            quadVertices[vertexIndex].Color.PackedValue = packedValue;
            vertexIndex++;

            quadVertices[vertexIndex].Position = setVertsUse[2];
            quadVertices[vertexIndex].TextureCoordinate = new Vector2(uvMin.X, uvMax.Y);
            quadVertices[vertexIndex].Color.PackedValue = packedValue;
            vertexIndex++;

            quadVertices[vertexIndex].Position = setVertsUse[1];
            quadVertices[vertexIndex].TextureCoordinate = new Vector2(uvMax.X, uvMin.Y);
            quadVertices[vertexIndex].Color.PackedValue = packedValue;
            vertexIndex++;

            // The second triangle gives corners 1 and 2 the same texture places as the first.
            quadVertices[vertexIndex].Position = setVertsUse[1];
            quadVertices[vertexIndex].TextureCoordinate = new Vector2(uvMax.X, uvMin.Y);
            quadVertices[vertexIndex].Color.PackedValue = packedValue;
            vertexIndex++;

            quadVertices[vertexIndex].Position = setVertsUse[2];
            quadVertices[vertexIndex].TextureCoordinate = new Vector2(uvMin.X, uvMax.Y);
            quadVertices[vertexIndex].Color.PackedValue = packedValue;
            vertexIndex++;

            quadVertices[vertexIndex].Position = setVertsUse[3];
            quadVertices[vertexIndex].TextureCoordinate = new Vector2(uvMax.X, uvMax.Y);
            quadVertices[vertexIndex].Color.PackedValue = packedValue;
            vertexIndex++;
        }


        /// <summary>
        /// Uses the Scale getter, so a bound joint's scale is included, times half the full texture
        /// size rather than the source rectangle's.
        /// </summary>
        public override Vector2 HalfSize { get { return new Vector2(Scale.X * halfSize.X, Scale.Y * halfSize.Y); } }
        public override float HalfSizeX { get { return Scale.X * halfSize.X; } }
        public override float HalfSizeY { get { return Scale.Y * halfSize.Y; } }

        /// <summary>
        /// Draws a line from the joint to the point quadBindDrawLen of the way toward the quad,
        /// with a small square at that point. Example: joint at (0,0) and DebugDrawPos (10,4) give
        /// a line ending at (5,2).
        /// </summary>
        public override void DebugDrawConnect(DebugDraw ddraw, Joint connectNode, Vector3 drawColor)
            {

            Vector2 twoPos = DebugDrawPos - connectNode.drawInfo.pos;  // Direction of Bind
            twoPos = quadBindDrawLen * twoPos;

            ddraw.DrawLine(twoPos + connectNode.drawInfo.pos, connectNode.drawInfo.pos, drawColor);

            ddraw.DrawRect(twoPos + connectNode.drawInfo.pos, quadBindDrawSize, quadBindDrawSize, 0, drawColor);
            }

        /// <summary>
        /// Draws two lines from DebugDrawPos, one along the local angle and one a quarter turn from
        /// it, as long as the source width and height times the local scale. The joint's angle and
        /// scale are not applied.
        /// </summary>
        public override void DebugDrawAxes(DebugDraw ddraw)
            {
            Vector2 destDist;
            Vector2 quadArea = new Vector2(sourceRect.Width, sourceRect.Height) * this.scale;

            destDist = quadArea.X * MathHelp.AngToVector(angle) + DebugDrawPos;
            ddraw.DrawLine(DebugDrawPos, destDist, Vector3.UnitX);

            destDist = quadArea.Y * MathHelp.AngToVector(MathHelper.PiOver2 + angle) + DebugDrawPos;
            ddraw.DrawLine(DebugDrawPos, destDist, Vector3.UnitY);

            }

        /// <summary>
        /// Hands out quad ids and only grows; GameCopy can still give two quads the same id.
        /// </summary>
        public static int nodeIdNum = 0;
        public static float debugRad = 10;

        protected static VertexPositionColorTexture[] quadVertices = null;
        protected static VertexDeclaration basicEffectVertexDeclaration = null;
        protected static VertexBuffer vertexBuffer = null;
        protected static int vertexIndex = 0;
        /// <summary>
        /// Six vertices per quad (two triangles) and up to 50 quads per batch give vertexMax 300.
        /// </summary>
        protected static int vertexGroupNum = 6;
        protected static int quadBatchMax = 50;
        /// <summary>
        /// vertexMax must stay declared after the two fields it reads: static initializers run in
        /// source order, and fields not yet initialized would still read zero.
        /// </summary>
        static private int vertexMax = vertexGroupNum * quadBatchMax;

        /// <summary>
        /// Sets the shared state so that the next quad compares as changed, unless it has no
        /// texture and uses Blend.Zero. staticTint becomes minus one in each channel, outside the
        /// 0..1 range.
        /// </summary>
        public static void ResetGraphics() {
            staticAlpha = -1f;
            staticBlendMode = Blend.Zero;
            staticTexture = null;
            staticTint = -Vector3.One;

        }

        public static Blend defaultNonSetBlend = Blend.BlendFactor;
        

        public static Effect sharedEffect = null;
        public static Effect customEffect = null;
        public static BasicEffect basicEffect = null;
        public static EffectPass effectPass = null;

        /// <summary>
        /// Only rewinds vertexIndex, so the next vertices overwrite the shared array from the
        /// start.
        /// </summary>
        public static void SetEffectPassOff(GraphicsDeviceManager graphics) {
        vertexIndex = 0;
        
          }

        /// <summary>
        /// Rewinds vertexIndex and turns BEffect's begin flag on; calling it twice has the same
        /// effect as calling it once.
        /// </summary>
        public static void SetEffectPassOn(GraphicsDeviceManager graphics)
        {
            vertexIndex = 0;

             // Start Sprite Batch so to set alpha blendmode
            if(!BEffect.beginEffectOn){
                BEffect.beginEffectOn = true;
                }
              
        }

        /// <summary>
        /// PreDrawString and PostDrawString bracket text drawing: the first rewinds the batch, and
        /// the second resets BEffect graphics, then rewinds and reopens the pass.
        /// </summary>
        public static void PreDrawString(GraphicsDeviceManager graphics)
        {
            // Stop Graphics Effect
            SetEffectPassOff(graphics);
        }

        public static void PostDrawString(GraphicsDeviceManager graphics)
        {
            // Restart Graphics Drawn
            BEffect.ResetGraphics(graphics);
            SetEffectPassOn(graphics);
        }

        public static void SetStaticBlendMode(Blend checkBlend, GraphicsDeviceManager graphics)
        {
            // The sprite batch restarts with the blend as its destination and source alpha as
            // its source, so the default InverseSourceAlpha is plain alpha blending. One state
            // is made per blend and kept.
            if (staticBlendMode != checkBlend)
            {
                staticBlendMode = checkBlend;
                if (!blendStates.TryGetValue(checkBlend, out BlendState state))
                {
                    state = new BlendState { ColorSourceBlend = Blend.SourceAlpha, AlphaSourceBlend = Blend.SourceAlpha, ColorDestinationBlend = checkBlend, AlphaDestinationBlend = checkBlend };
                    blendStates[checkBlend] = state;
                }
                // End then Begin needs the shared sprite batch to be already begun. Ending it
                // submits the sprites queued so far under the old blend.
                LowGame.spriteBatch.End();
                LowGame.spriteBatch.Begin(SpriteSortMode.Deferred, state);
            }
        }


        /// <summary>
        /// When DrawOn is false everything is skipped, so a hidden quad leaves the shared texture
        /// and blend unchanged.
        /// </summary>
        public override void Draw(GraphicsDeviceManager graphics, CamInfo camInfo)
        {
            if (this.DrawOn)
            {

                bool changeGraphics = false;

                // Compared with the state left by the last quad, whether it came through Draw or
                // DrawDynamics.
                if (staticTexture != texture) { changeGraphics = true; }
                if (staticBlendMode != blendMode) { changeGraphics = true; }

                // Rewinds the batch when it holds vertices and either the texture or blend changed
                // or it reached vertexMax.
                if ((vertexIndex > 0) && (changeGraphics == true || vertexIndex >= Quad.vertexMax))
                {
                    if (vertexIndex >= Quad.vertexMax)
                    {
                        vertexIndex = Quad.vertexMax;
                    }
                    #region Mono
                    {
                        SetEffectPassOff(graphics);
                        SetEffectPassOn(graphics);

                    }
                    #endregion Mono
                }

                // Reset Texture
                if (staticTexture != texture)
                {
                    staticTexture = texture;
                    AssignEffectTexture(texture);
                }

                // Reset Blend
                // The static texture and blend are updated after the flush check, so the
                // comparison above still sees the previous quad's state.
                SetStaticBlendMode(blendMode, graphics);



                // Overrides of SetVerts receive the camera position and zoom here, before the
                // sprite fields are read below.
                SetVerts(camInfo.Pos, camInfo.Zoom);

                // The vertex batch is rewound before and reopened after the sprite batch call, so
                // no vertices from this path stay queued.
                SetEffectPassOff(graphics);



                Vector3 useTint = Tint;
                float useAlpha = Alpha;

                    Vector2 useScale = spriteScale;
                    SpriteEffects spriteFlip = SpriteEffects.None;
                    Vector2 offset = Vector2.Zero;

                    // A single negative axis becomes a SpriteEffects flip: its scale is made
                    // positive and the origin is set to the rect's width or height. When both axes
                    // are negative, neither branch runs and the negative scale goes to the sprite
                    // batch unchanged.
                    if (spriteScale.X < 0 && spriteScale.Y >= 0)
                    {
                        spriteFlip = SpriteEffects.FlipHorizontally;
                        useScale.X = -useScale.X;
                        offset = new Vector2(this.sourceRect.Width, 0);
                    }
                    if (spriteScale.X >= 0 && spriteScale.Y < 0)
                    {
                        spriteFlip = SpriteEffects.FlipVertically;
                        useScale.Y = -useScale.Y;
                        offset = new Vector2(0, this.sourceRect.Height);
                    }

                    // A quad whose texture failed to load draws nothing.
                    if (texture != null)
                    {
                        LowGame.spriteBatch.Draw(texture, spritePos, sourceRect, new Color(useTint.X, useTint.Y, useTint.Z, useAlpha), spriteAngle, offset, useScale, spriteFlip, 0);
                    }

                SetEffectPassOn(graphics);
            }
        }

        /// <summary>
        /// Draws any four-cornered shape with the given texture and blend, without checking DrawOn.
        /// After the same rewind test as Draw, it appends six vertices through SetVertsDynamics;
        /// fourPoints needs at least four entries.
        /// </summary>
        public void DrawDynamics(Vector2[] fourPoints, Vector3 useTint, float useAlpha, Texture2D newTexture, Blend newBlendMode, GraphicsDeviceManager graphics, CamInfo camInfo)
        {

            bool changeGraphics = false;

            if (staticTexture != newTexture) { changeGraphics = true; }
            if (staticBlendMode != newBlendMode) { changeGraphics = true; }

            if ((vertexIndex > 0) && (changeGraphics == true || vertexIndex >= Quad.vertexMax))
            {
                if (vertexIndex >= Quad.vertexMax)
                {
                    vertexIndex = Quad.vertexMax;
                }
                #region Mono
                {
                    SetEffectPassOff(graphics);
                    SetEffectPassOn(graphics);
                }
                #endregion Mono
            }

            // Reset Texture
            if (staticTexture != newTexture) { staticTexture = newTexture; AssignEffectTexture(newTexture); }

            // Reset Blend
            SetStaticBlendMode(newBlendMode, graphics);

            // New Verts Check
            SetVertsDynamics(fourPoints, useTint, useAlpha, camInfo.Pos, camInfo.Zoom);
        }

        /// <summary>
        /// Writes one text line per value, with floats going through LowObj.AddTextLineFloat. Tint
        /// and Alpha are written through their getters, so a bound quad stores the sum with its
        /// joint's values.
        /// </summary>
        public override void Save(FileStream fs, float version)
        {
            // The node type comes first; Load does not read it and starts at the id.
            int setNodeType = (int)nodeType;
            AddTextLine(fs, setNodeType.ToString() );
            AddTextLine(fs, id.ToString());
            AddTextLine(fs, nodeBox.Text );
            AddTextLine(fs, drawOn.ToString() );
            bool expandOn = false;
            if (nodeBox.Expander != null)
            {
                expandOn = nodeBox.Expander.ON;
            }
            
            AddTextLine(fs, expandOn.ToString());
            AddTextLine(fs, textureIndex.ToString() );
            LowObj.AddTextLineFloat(fs, angle.ToString());
            LowObj.AddTextLineFloat(fs, pos.X.ToString());
            LowObj.AddTextLineFloat(fs, pos.Y.ToString());
            LowObj.AddTextLineFloat(fs, scale.X.ToString());
            LowObj.AddTextLineFloat(fs, scale.Y.ToString());
            LowObj.AddTextLineFloat(fs, Tint.X.ToString() );
            LowObj.AddTextLineFloat(fs, Tint.Y.ToString() );
            LowObj.AddTextLineFloat(fs, Tint.Z.ToString() );
            LowObj.AddTextLineFloat(fs, Alpha.ToString() );
            LowObj.AddTextLineFloat(fs, uvMin.X.ToString());
            LowObj.AddTextLineFloat(fs, uvMin.Y.ToString());
            LowObj.AddTextLineFloat(fs, uvMax.X.ToString());
            LowObj.AddTextLineFloat(fs, uvMax.Y.ToString());
            int blendInt = (int)BlendMode;
            AddTextLine(fs, blendInt.ToString() );

            // Joint.SaveId writes the bound joint's id. Load reads it back as loadedBindJointId
            // and tests it against -1. Offsets follow only when bound, preceded by their count,
            // MAX.
            Joint.SaveId(fs, bindJoint, version);

            if (bindJoint != null)
              {
                  int numVerts = (int)VERT_ORDER.MAX;
                  AddTextLine(fs, numVerts.ToString() );
                  for (int i = 0; i < numVerts; i++)
                  {
                      vertOffset[i].Save(fs, version);
                  }
              }
        }

        /// <summary>
        /// Reads the fields in Save's order. Scale, Red, Green, Blue and Alpha go through setters
        /// that ignore writes while bound, and the DrawOn setter writes only the base flag. Only
        /// the texture index is restored, not the texture.
        /// </summary>
        public override void Load(ByteArray sr, float version, ContentManager contentMan)
        {
            id = ReadInt(sr);
            // Without text boxes, the name is still read as raw bytes so that the stream stays
            // aligned with the fields after it.
            if (LowGame.allowTBoxes)
            {
                nodeBox.Text = ReadString(sr);
            }
            else
            {
                int bytesRead = 0;
                ReadBytes(sr, ref bytesRead);
            }


            DrawOn = ReadBool(sr);
            bool wasExpand = ReadBool(sr);
            if (LowGame.allowTBoxes)
            {
                if (nodeBox.Expander != null)
                {
                    nodeBox.Expander.ON = wasExpand;
                }
            }

            textureIndex = ReadInt(sr);
            angle = ReadFloat(sr);
            Pos = ReadVector2(sr);
            Scale = ReadVector2(sr);
            Red = ReadFloat(sr);
            Green = ReadFloat(sr);
            Blue = ReadFloat(sr);
            Alpha = ReadFloat(sr);
            uvMin = ReadVector2(sr);
            uvMax = ReadVector2(sr);
            BlendMode = (Blend)(ReadInt(sr));



            loadedBindJointId = ReadInt(sr);

            // An id of -1 means unbound, and no offsets follow. Otherwise the first offset goes
            // into vertOffset[0], and any further saved offsets are read past with LoadBlank to
            // keep the stream aligned.
            if( loadedBindJointId != -1 )
              {


                int numVerts = ReadInt(sr); 
                vertOffset[0].Load(sr, version, contentMan);

                  for (int i = 1; i < numVerts; i++)
                  {
                      JointSpaceInfo.LoadBlank(sr, version, contentMan);
                  }
                  numVerts = (int)VERT_ORDER.MAX;
                   
              }

        }

        

    }
