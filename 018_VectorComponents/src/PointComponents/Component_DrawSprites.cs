/*
 * Draws point sets in the viewport as soft blobs, with one colour per point and one size per set,
 * and produces no output. Each solve iteration that passes validation turns its points and colours
 * into a sprite draw list and stores it together with its size. The first iteration of a solution
 * clears the stored lists. DrawViewportMeshes then draws every stored list using a sprite bitmap
 * created on first draw.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Rhino.Display;
using VectorComponents.My.Resources;

namespace VectorComponents.PointComponents
{
    public class Component_DrawSprites : GH_Component
    {

        /// <summary>
        /// Created lazily in DrawViewportMeshes and reused for every later draw.
        /// </summary>
        private DisplayBitmap m_sprite;                 
        /// <summary>
        /// M_clouds and m_sizes are appended together, so index i in one matches index i in the
        /// other. Both stay null until the first solve.
        /// </summary>
        private List<DisplayBitmapDrawList> m_clouds;   
        private List<float> m_sizes;                    
        
        public Component_DrawSprites()
          : base("Cloud Display", "Cloud", "Draw a collection of points as a fuzzy cloud", "Vector", "Point")
        {
        }
        
        protected override System.Drawing.Bitmap Icon
        {
            get { return base.Icon; }
        }
        
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.hidden; }
        }
        public override Guid ComponentGuid
        {
            get { return new Guid("{059B72B0-9BB3-4542-A805-2DCD27493164}"); }
        }
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.Register_PointParam("Points", "P", "Points to draw", GH_ParamAccess.list);
            pManager.Register_ColourParam("Colours", "C", "Colour for each point", GH_ParamAccess.list);
            pManager.Register_DoubleParam("Size", "S", "Size for each blob");
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            // Nothing to output
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Iteration 0 starts a new solution, so the clouds from the previous solution are
            // dropped and each later iteration adds its own.
            if (DA.Iteration == 0)
            {
                m_clouds = new List<DisplayBitmapDrawList>();       
                m_sizes = new List<float>();
            }
            
            var m_points = new List<Point3d>();                     
            var m_colours = new List<System.Drawing.Color>();
            double m_size = 0.0;
            if (DA.GetDataList(0, m_points)) { }
            else return;
            if (DA.GetDataList(1, m_colours)) { }
            else return;
            if (DA.GetData(2, ref m_size)) { }
            else return;
            if (m_size <= 0.0)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Size must be a positive number");
                return;
            }

            // A single colour is repeated to match the point count, so 5 points with 1 colour
            // become 5 colours. Any other mismatch is an error.
            if (m_points.Count != m_colours.Count)                  
            {
                if (m_colours.Count == 1)
                {
                    while (m_colours.Count != m_points.Count)
                        m_colours.Add(m_colours[0]);
                }
                else
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "You must supply equal amounts of colours and points");
                    return;
                }
            }

            // Walking from the end keeps the remaining indices valid while items are removed.
            // Removing from both lists keeps each colour paired with its point.
            for (int i = m_points.Count - 1; i >= 0; i--)           
            {
                if (m_points[i].IsValid == false)
                {
                    m_points.RemoveAt(i);
                    m_colours.RemoveAt(i);
                }
            }

            // If every point was invalid, nothing is stored, so this iteration draws nothing.
            if (m_points.Count == 0)
            {
                return;
            }
            
            var _drawlist = new DisplayBitmapDrawList();
            _drawlist.MaximumCachedSortLists = 200;
            _drawlist.SetPoints(m_points, m_colours);
            
            m_clouds.Add(_drawlist);
            // The size is stored as a float, the type passed to DrawSprites.
            m_sizes.Add(System.Convert.ToSingle(m_size));
        }
        
        public override void DrawViewportMeshes(IGH_PreviewArgs args)
        {
            base.DrawViewportMeshes(args);                      
            // The list is null until the first solve, and then there is nothing to draw.
            if (m_clouds is not null)
            {

                if (m_sprite is null)
                {
                    m_sprite = new DisplayBitmap(Resources.FuzzySprite_64x64);
                }

                for (int i = 0, loopTo = m_clouds.Count - 1; i <= loopTo; i++)
                {
                    // Each cloud is drawn with its own size, looked up by the same index.
                    args.Display.DrawSprites(m_sprite, m_clouds[i], m_sizes[i], true);
                }
            }
        }
    }
}
