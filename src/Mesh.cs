/*
 * Manages a mesh as a tree of Quad nodes hung from the node's StartChild, with siblings linked
 * through Next and children through StartChild. The static helpers walk that tree depth-first,
 * visiting children before Next siblings, to rescale for a new texture size, set blend modes or
 * assign texture paths. Instance methods gather collision extents, rebuild a copy of another mesh,
 * append quads, draw, unbind quads whose joints are marked deleted, and save or load the top-level
 * quad chain. Copying and loading both pick a texture loader by whether a ContentManager is given,
 * then rebind joints by stored ids found in ParentScene. The static Quad.nodeIdNum counter is
 * reset by the constructor, written by Save, restored by Load and used in AddQuad names.
 */
using Microsoft.Xna.Framework;
using Microsoft.Xna.Framework.Content;
using Microsoft.Xna.Framework.Graphics;

    public class Mesh : AnimNode
    {
        /// <summary>
        /// The getter casts StartChild, so the start child must be a Quad. The setter goes through
        /// the base Child property while there is no start child, and otherwise overwrites the
        /// field directly.
        /// </summary>
        public Quad QuadStart
        {
            get { return (Quad)StartChild; }
            set
            {
                if (startChild == null) Child = value;
                else startChild = value;
            }
        }


        public CollExtents Extents { get { return extents; } }
        protected CollExtents extents;

        public float VertExtentRadius { get { return vertExtentRadius; } }
        protected float vertExtentRadius;

        /// <summary>
        /// Stored next to the radius so comparisons against squared distances need no square root.
        /// </summary>
        public float VertExtentRadiusSquared { get { return vertExtentRadiusSquared; } }
        protected float vertExtentRadiusSquared;
        
        /// <summary>
        /// For each quad whose skin path equals oldTextureName, scale is multiplied by the
        /// old-to-new size ratio. An old 128x64 texture replaced by a 256x64 one gives (0.5, 1).
        /// changeMade is only ever set to true, so the caller must start it at false. A null sQuad
        /// ends that branch of the walk.
        /// </summary>
        public static void RecursiveAutoResizeQuad(Quad sQuad, Scene parentScene, string newTextureName, Texture2D newTexture, string oldTextureName, Texture2D oldTexture, ref bool changeMade)
        {
            if (sQuad != null)
            {
                string path = parentScene.GetSkinPath(sQuad.TextureIndex);

                if (path == oldTextureName)
                {
                    Vector2 mag = new Vector2((float)oldTexture.Width / newTexture.Width, (float)oldTexture.Height / newTexture.Height);

                    sQuad.IgnoreBindingMultiplyScale(mag);

                    changeMade = true;
                }
                if (sQuad.StartChild != null) RecursiveAutoResizeQuad((Quad)sQuad.StartChild, parentScene, newTextureName, newTexture, oldTextureName, oldTexture, ref changeMade);
                if (sQuad.Next != null) RecursiveAutoResizeQuad((Quad)sQuad.Next, parentScene, newTextureName, newTexture, oldTextureName, oldTexture, ref changeMade);
            }
        }


        /// <summary>
        /// Unlike the resize walk, sQuad itself must not be null; only the child and Next links are
        /// null-checked.
        /// </summary>
        public static void RecursiveSetBlendMode(Quad sQuad, Blend newBlend)
        {
            sQuad.BlendMode = newBlend;

            if (sQuad.StartChild != null) RecursiveSetBlendMode((Quad)sQuad.StartChild, newBlend);

            if (sQuad.Next != null) RecursiveSetBlendMode((Quad)sQuad.Next, newBlend);
        }
        
        /// <summary>
        /// matchIndex limits the change to quads already using textureIndex, and onlySelected
        /// limits it to selected quads. An empty path clears the texture instead of loading one.
        /// The walk continues into children and siblings whether or not the current quad matched.
        /// </summary>
        public static void RecursiveSetTexturePath(Quad sQuad, LowGame editor, string texturePath, int textureIndex, bool matchIndex, bool onlySelected, ContentManager contentMan)
        {
            if (sQuad.TextureIndex == textureIndex || !matchIndex)
            {
                if (sQuad.Selected || !onlySelected)
                {
                    if (texturePath == string.Empty)
                    {
                        sQuad.SetTexture = null;
                    }
                    else
                    {
                        if (contentMan != null)
                        {
                            sQuad.LoadTextureContent(editor.graphics, contentMan, editor.fileMan.GetFullTextureFileName(texturePath), texturePath, editor.fileMan);
                        }
                        else
                        {
                            // Reached only when contentMan is null, which is passed on to the
                            // direct loader.
                            sQuad.LoadTexture(editor.graphics, contentMan, editor.fileMan.GetFullTextureFileName(texturePath), texturePath, editor.fileMan);
                        }
                    }

                    // Assigned even when matchIndex already guaranteed the same index, so
                    // non-matching mode moves every affected quad onto textureIndex.
                    sQuad.TextureIndex = textureIndex;
                }
            }

            if (sQuad.StartChild != null) RecursiveSetTexturePath((Quad)sQuad.StartChild, editor, texturePath, textureIndex, matchIndex, onlySelected, contentMan);
            if (sQuad.Next != null) RecursiveSetTexturePath((Quad)sQuad.Next, editor, texturePath, textureIndex, matchIndex, onlySelected, contentMan);
        }


        public Mesh(string nodeName) : base(nodeName)
        {
            // The counter is static and shared, so building any new mesh restarts numbering for
            // all quads.
            Quad.nodeIdNum = 0;

            extents = new CollExtents();
        }


        private void RecursiveGatherExtents(GraphicsDeviceManager graphics, Quad sQuad,CollExtents vertExtents)
        {
            sQuad.GatherVertExtents(graphics, vertExtents);

            if (sQuad.StartChild != null) RecursiveGatherExtents(graphics, (Quad)sQuad.StartChild, vertExtents);
            if (sQuad.Next != null) RecursiveGatherExtents(graphics, (Quad)sQuad.Next, vertExtents);
        }

        /// <summary>
        /// Clears the extents before accumulating vertices from the whole quad tree. An empty mesh
        /// leaves both radius values at zero.
        /// </summary>
        public void GatherExtents(GraphicsDeviceManager graphics)
        {
            extents.Reset();

            vertExtentRadius = 0.0f;

            vertExtentRadiusSquared = 0.0f;

            if (QuadStart != null)
            {
                RecursiveGatherExtents(graphics, QuadStart, extents);

                vertExtentRadius = extents.GetRadius();

                vertExtentRadiusSquared = vertExtentRadius * vertExtentRadius;
            }
        }


        public void RemoveTextures()
        {
            if (QuadStart != null) RecursiveRemoveTextures(QuadStart);
        }

        private void RecursiveRemoveTextures(Quad sQuad)
        {
            sQuad.SetTexture = null;

            if (sQuad.StartChild != null) RecursiveRemoveTextures((Quad)sQuad.StartChild);

            if (sQuad.Next != null) RecursiveRemoveTextures((Quad)sQuad.Next);
        }


        /// <summary>
        /// Builds one quad matching copyFrom's node type, using the editor's graphics and matrices
        /// from ParentScene, and copies its data. It then loads the texture for the copied skin
        /// index, rebinds joints and links the quad into the tree under construction. It recurses
        /// into Next first, then StartChild.
        /// </summary>
        private void RecursiveCopyBuild(GraphicsDeviceManager graphics, Quad copyFrom, ref Quad startQuad, Quad addTo, Quad oldQuad, bool parentStartChild, ContentManager contentMan, FileMan fileMan, Matrix worldMatrix, Matrix viewMatrix, Matrix projectionMatrix)
        {
            Quad newQuad = null;
            
            switch (copyFrom.nodeType)
            {
                case NodeType.ONE_JOINT:
                {
                    newQuad = new QuadOneJoint(ParentScene, Vector2.Zero, string.Empty, ParentScene.editor.graphics, string.Empty, string.Empty, contentMan, fileMan, ParentScene.editor.worldMatrix, ParentScene.editor.viewMatrix, ParentScene.editor.projectionMatrix);
                }
                break;
                case NodeType.TWO_JOINT:
                {
                    newQuad = new QuadTwoJoint(ParentScene, Vector2.Zero, string.Empty, ParentScene.editor.graphics, string.Empty, string.Empty, contentMan, fileMan, ParentScene.editor.worldMatrix, ParentScene.editor.viewMatrix, ParentScene.editor.projectionMatrix);
                }
                break;
            }

            newQuad.GameCopy(copyFrom);

            string newTextureName = ParentScene.GetSkinPath(newQuad.TextureIndex);

            if (contentMan != null)
            {
                newQuad.LoadTextureContent(ParentScene.editor.graphics, contentMan, ParentScene.editor.fileMan.GetFullTextureFileName(newTextureName), newTextureName, ParentScene.editor.fileMan);
            }
            else
            {
                newQuad.LoadTexture(ParentScene.editor.graphics, contentMan, ParentScene.editor.fileMan.GetFullTextureFileName(newTextureName), newTextureName, ParentScene.editor.fileMan);
            }
            
            // An id of -1 means no binding. Two ids are resolved through ParentScene.FindJoint and
            // one id through a recursive id search from ParentScene. The quad is rebound only if
            // every found node is a Joint; otherwise it stays unbound.
            if (newQuad.LoadedBindJointTwoId != -1 && newQuad.LoadedBindJointId != -1)
            {
                AnimNode tempJ = null;

                ParentScene.FindJoint(newQuad.LoadedBindJointId, ref tempJ);

                AnimNode tempTwoJ = null;

                ParentScene.FindJoint(newQuad.LoadedBindJointTwoId, ref tempTwoJ);

                if (tempJ != null && tempJ is Joint && tempTwoJ != null && tempTwoJ is Joint)
                {
                    newQuad.Rebind((Joint)tempJ, (Joint)tempTwoJ, ParentScene);
                }
            }
            else if (newQuad.LoadedBindJointId != -1)
            {
                AnimNode tempJ = null;

                AnimNode.RecursiveFindNodeById(ParentScene, newQuad.LoadedBindJointId, ref tempJ);

                if (tempJ != null && tempJ is Joint)
                {
                    newQuad.Rebind((Joint)tempJ, ParentScene);
                }
            }
           
            if (startQuad == null)
            {
                startQuad = newQuad;
            }
            else
            {
                // A first child (parentStartChild) is attached to the quad it was copied under.
                // Its Next siblings receive that same parent as addTo and are attached to it too.
                if (parentStartChild) if (oldQuad != null) addTo = oldQuad;

                // With no addTo the quad is a sibling of the start quad, in the mesh's Next chain.
                if (addTo == null) AnimNode.RecursiveFindNextEnd(startQuad).SetNextDirect(newQuad);
                else addTo.SetChildDirect(newQuad);
            }                

            if (copyFrom.Next != null)
            {
                oldQuad = newQuad;

                RecursiveCopyBuild(graphics, (Quad)copyFrom.Next, ref startQuad, addTo, oldQuad, false, contentMan, fileMan, worldMatrix, viewMatrix, projectionMatrix);
            }

            if (copyFrom.StartChild != null)
            {
                oldQuad = newQuad;

                RecursiveCopyBuild(graphics, (Quad)copyFrom.StartChild, ref startQuad, addTo, oldQuad, true, contentMan, fileMan, worldMatrix, viewMatrix, projectionMatrix);
            }
        }

        /// <summary>
        /// Builds the new tree, then assigns the startChild field directly, so any quads this mesh
        /// held are replaced. An empty source leaves this mesh unchanged.
        /// </summary>
        public void Copy(Mesh source, GraphicsDeviceManager graphics, ContentManager contentMan, FileMan fileMan, Matrix worldMatrix, Matrix viewMatrix, Matrix projectionMatrix)
        {
            if (source.QuadStart != null)
            {
                Quad newStart = null;

                RecursiveCopyBuild(graphics, source.QuadStart, ref newStart, null, null, true, contentMan, fileMan, worldMatrix, viewMatrix, projectionMatrix);

                startChild = newStart;
            }
        }


        /// <summary>
        /// New quads are always two-joint quads named from the current counter, such as "Quad7"
        /// when nodeIdNum is 7. They are appended to the end of the top-level Next chain, or become
        /// QuadStart when the mesh is empty.
        /// </summary>
        public Quad AddQuad(Vector2 startPos, GraphicsDeviceManager graphics, string newFileName, string loadFilePathName, ContentManager contentMan, FileMan fileMan, Matrix worldMatrix, Matrix viewMatrix, Matrix projectionMatrix)
        {
            Quad newQuad = new QuadTwoJoint(ParentScene, startPos, "Quad" + Quad.nodeIdNum.ToString(), graphics, newFileName, loadFilePathName, contentMan, fileMan, worldMatrix, viewMatrix, projectionMatrix);

            if (QuadStart == null)
            {
                QuadStart = newQuad;

                return newQuad;
            }
            else
            {
                AnimNode nextEnd = null;

                nextEnd = AnimNode.RecursiveFindNextEnd(QuadStart);

                // If no chain end is found, the new quad is linked straight after QuadStart.
                if (nextEnd != null)
                {
                    nextEnd.SetNextDirect(newQuad);                    
                }
                else
                {
                    QuadStart.SetNextDirect(newQuad);
                }

                return newQuad;
            }
        }


        /// <summary>
        /// Draws only from drawQuadStart to drawQuadEnd via RecurseDrawLimit; DrawOn gates this and
        /// every other draw entry point here.
        /// </summary>
        public void Draw(Quad drawQuadStart, Quad drawQuadEnd, GraphicsDeviceManager graphics, CamInfo camInfo)
        {
            if (drawQuadStart != null && DrawOn) AnimNode.RecurseDrawLimit(drawQuadStart, drawQuadEnd, graphics, camInfo);
        }

        public void Draw(Quad drawQuadStart, GraphicsDeviceManager graphics, CamInfo camInfo)
        {
            if (drawQuadStart != null && DrawOn) AnimNode.RecurseDraw(drawQuadStart, graphics, camInfo);
        }

        public override void Draw(GraphicsDeviceManager graphics, CamInfo camInfo)
        {
            if (QuadStart != null && DrawOn) AnimNode.RecurseDraw(QuadStart, graphics, camInfo);
        }

        public override void DebugDraw(DebugDraw ddraw)
        {
            if (QuadStart != null && DrawOn)
            {
                AnimNode.RecurseDebugDraw(QuadStart, ddraw);
            }
        }
        
        /// <summary>
        /// Callback for RecursiveCall. A quad is unbound when either of its bound joints is flagged
        /// Deleted, even if the other joint still exists.
        /// </summary>
        private void DeleteUnbindCallback(AnimNode node)
        {
            Quad tempQuad = (Quad)node;

            if (tempQuad != null)
            {
                if ((tempQuad.BindJoint != null && tempQuad.BindJoint.Deleted) || (tempQuad.BindJointTwo != null && tempQuad.BindJointTwo.Deleted))
                {
                    tempQuad.Unbind();
                }
            }
        }

        /// <summary>
        /// Run after joints are deleted so quads bound to them drop those bindings; an empty mesh
        /// does nothing.
        /// </summary>
        public void DeleteUnbind()
        {
            if (QuadStart != null)
            {
                AnimNode.RecursiveCall(QuadStart, DeleteUnbindCallback);
            }
        }


        /// <summary>
        /// Reads the node type first, then creates the matching quad. The callback is set before
        /// Load when LowGame.allowTBoxes is on. Texture and joint binding follow the same rules as
        /// the copy path, so joints must already exist in the scene or the binding is skipped.
        /// </summary>
        private Quad LoadNode(ByteArray sr, float version, TBox.ONCallback setONCallback, ContentManager contentMan, FileMan fileMan)
        {
            int sType = AnimNode.ReadInt(sr);
            
            Quad newQuad = null;
            
            switch (sType)
            {
                case (int)NodeType.ONE_JOINT:
                {
                    newQuad = new QuadOneJoint(ParentScene, Vector2.Zero, string.Empty, ParentScene.editor.graphics, string.Empty, string.Empty, contentMan, fileMan, ParentScene.editor.worldMatrix, ParentScene.editor.viewMatrix, ParentScene.editor.projectionMatrix);
                }
                break;
                case (int)NodeType.TWO_JOINT:
                {
                    newQuad = new QuadTwoJoint(ParentScene, Vector2.Zero, string.Empty, ParentScene.editor.graphics, string.Empty, string.Empty, contentMan, fileMan, ParentScene.editor.worldMatrix, ParentScene.editor.viewMatrix, ParentScene.editor.projectionMatrix);
                }
                break;
            }

            if (LowGame.allowTBoxes) newQuad.nodeBox.onCallback = setONCallback;

            newQuad.Load(sr, version, contentMan);

            string textureName = ParentScene.GetSkinPath(newQuad.TextureIndex);

            if (contentMan != null)
            {
                newQuad.LoadTextureContent(ParentScene.editor.graphics, contentMan, ParentScene.editor.fileMan.GetFullTextureFileName(textureName), textureName, ParentScene.editor.fileMan);
            }
            else
            {
                newQuad.LoadTexture(ParentScene.editor.graphics, contentMan, ParentScene.editor.fileMan.GetFullTextureFileName(textureName), textureName, ParentScene.editor.fileMan);
            }

            if (newQuad.LoadedBindJointTwoId != -1 && newQuad.LoadedBindJointId != -1)
            {
                AnimNode tempJ = null;

                ParentScene.FindJoint(newQuad.LoadedBindJointId, ref tempJ);

                AnimNode tempTwoJ = null;

                ParentScene.FindJoint(newQuad.LoadedBindJointTwoId, ref tempTwoJ);

                if (tempJ != null && tempJ is Joint && tempTwoJ != null && tempTwoJ is Joint)
                {
                    newQuad.Rebind((Joint)tempJ, (Joint)tempTwoJ, ParentScene);
                }
            }
            else if (newQuad.LoadedBindJointId != -1)
            {
                AnimNode tempJ = null;

                AnimNode.RecursiveFindNodeById(ParentScene, newQuad.LoadedBindJointId, ref tempJ);

                if (tempJ != null && tempJ is Joint)
                {
                    newQuad.Rebind((Joint)tempJ, ParentScene);
                }
            }

            return newQuad;
        }

        /// <summary>
        /// Text layout: the id counter, then the number of quads in the top-level Next chain, then
        /// each of those quads' own Save output. Three chained quads write a count of 3.
        /// </summary>
        public override void Save(System.IO.FileStream fs, float version)
        {
            AddTextLine(fs, Quad.nodeIdNum.ToString());

            AnimNode tempQuad = QuadStart;

            int nodeCount = 0;

            while (tempQuad != null)
            {
                nodeCount++;

                tempQuad = tempQuad.Next;
            }
            
            AddTextLine(fs, nodeCount.ToString());

            if (QuadStart != null)
            {
                tempQuad = QuadStart;

                while (tempQuad != null)
                {
                    tempQuad.Save(fs, version);

                    tempQuad = tempQuad.Next;
                }
            }
        }

        /// <summary>
        /// Mirrors Save. Restoring nodeIdNum lets later AddQuad names carry on from the saved
        /// value. A count of 0 leaves the mesh empty. The first quad is marked Selected, and the
        /// rest are chained with SetNextDirect in file order.
        /// </summary>
        public void Load(ByteArray sr, float version, TBox.ONCallback setONCallback, ContentManager contentMan)
        {   
            Quad.nodeIdNum = AnimNode.ReadInt(sr);

            int nodeCount = AnimNode.ReadInt(sr);

            QuadStart = null;

            if (nodeCount > 0)
            {
                QuadStart = LoadNode(sr, version, setONCallback, contentMan, ParentScene.editor.fileMan);

                QuadStart.Selected = true;
                
                Quad tempQuad = QuadStart;

                for (int i = 1; i < nodeCount; i++)
                {
                    Quad newQuad = LoadNode(sr, version, setONCallback, contentMan, ParentScene.editor.fileMan);

                    tempQuad.SetNextDirect(newQuad);

                    tempQuad = newQuad;
                }
            }
        }
    }
