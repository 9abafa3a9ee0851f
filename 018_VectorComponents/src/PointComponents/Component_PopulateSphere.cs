/*
 * Fills a box region with N points that stay as far apart as they can, using best-candidate
 * sampling, optionally placed around given existing points. All work happens in the coordinates of
 * the box plane. Existing points are remapped into those coordinates and stored as nodes. Each new
 * point is chosen from random candidates inside the box intervals as the one farthest from its
 * nearest node. A search tree over the nodes is rebuilt for every insertion, and only the inserted
 * points are output, converted back to world coordinates.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Geometry;
using Rhino.Geometry;
using Grasshopper.Kernel.Types;

namespace VectorComponents.PointComponents
{
    public class Component_PopulateSphere : GH_Component
    {
        public Component_PopulateSphere()
          : base("Populate Sphere", "PopSphere", "Populate a spherical surface with points", "Vector", "Grids")
        {
        }
        protected override System.Drawing.Bitmap Icon
        {
            get { return null; }
        }
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.hidden; }
        }
        public override Guid ComponentGuid
        {
            get { return new Guid("{1C7910B5-F4D0-470a-B956-7EA8564C728A}"); }
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // The default region is 10 by 10 by 2 on the world XY plane.
            pManager.Register_BoxParam("Region", "R", "Box that defines the 3D region for point insertion", new GH_Box(new Box(Rhino.Geometry.Plane.WorldXY, new Interval(0.0, 10.0), new Interval(0.0, 10.0), new Interval(0.0, 2.0))));
            pManager.Register_IntegerParam("Count", "N", "Number of points to add", 100);
            pManager.Register_IntegerParam("Seed", "S", "Random seed for insertion", 1);
            pManager.Register_PointParam("Points", "P", "Optional pre-existing population", GH_ParamAccess.list);
            // Making this input optional lets the component run without existing points, in which
            // case cpt stays empty.
            pManager[3].Optional = true;
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.Register_PointParam("Population", "P", "Population of inserted points");
        }
        
        protected override void SolveInstance(IGH_DataAccess DA)
        {

            int N = 0;                                      
            Box bbox = Box.Unset;                           
            if (DA.GetData(0, ref bbox)) { }
            else return;
            if (DA.GetData(1, ref N)) { }
            else return;
            int i;                                          
            double u, v, w;
            int seed = 0;                                   
            if (DA.GetData(2, ref seed)) { }
            else return;
            Random rnd;                                     
            double Rmax;                                    
            int j;                                          
            double u_, v_, w_;                              
            Node3Proximity proximity;                     
            var cpt = new List<Point3d>();                  
            DA.GetDataList(3, cpt);                         


            // A count of zero ends the solve quietly with no output.
            if (N == 0)
            {
                return;
            }

            if (N < 0)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Count must be a positive value");
                return;
            }

            if (bbox.IsValid) { }
            else return;
            // Only a box with all three extents zero is rejected. With one or two zero extents it
            // still works, so a Z extent of 0 gives points in a flat rectangle.
            if (bbox.X.Length == 0.0)
            {
                if (bbox.Y.Length == 0.0)
                {
                    if (bbox.Z.Length == 0.0)
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Region cannot be a singularity");
                        return;
                    }
                }
            }
            
            // The seed makes the result repeatable for the same inputs.
            rnd = new Random(seed);                         
            
            Node3List cnodes = new Node3List();             
            for (i = 0; i <= cpt.Count - 1; i++)            
            {
                Point3d p_;                                 
                // Candidates are generated in plane coordinates, so existing points must be in the
                // same frame for their distances to compare.
                bbox.Plane.RemapToPlaneSpace(cpt[i], out p_);
                cnodes.Append(new Node3(p_, -1));           
            }
            
            var pts = new List<GH_Point>();                 
            
            // MaxValue keeps the early exit below from firing until a first search has recorded a
            // real radius.
            Rmax = Double.MaxValue;                         

            for (i = 1; i <= N; i++)                                
            {
                
                // With no nodes there is nothing to keep away from, so the first point is simply
                // random within the box.
                if (cnodes.Count == 0)                              
                {
                    // ParameterAt maps a normalized value onto the interval, so 0.25 on an X
                    // interval from 0 to 10 gives 2.5.
                    u = bbox.X.ParameterAt(rnd.NextDouble());
                    v = bbox.Y.ParameterAt(rnd.NextDouble());
                    w = bbox.Z.ParameterAt(rnd.NextDouble());
                    
                    cnodes.Append(new Node3(u, v, w, -1));
                    
                    pts.Add(new GH_Point(bbox.Plane.PointAt(u, v, w)));
                }
                else
                {
                    
                    // At least 100 candidates are tried, and more once there are more nodes: 40
                    // nodes give 100 and 250 nodes give 250.
                    int count = Math.Max(100, cnodes.Count);    
                    // MinValue lies below any distance, so the first candidate always becomes the
                    // current best.
                    double rad = Double.MinValue;               
                    double bu = 0.0; double bv = 0.0; double bw = 0.0;      
                    
                    // The tree is rebuilt on every insertion so that the point appended in the
                    // previous round is included.
                    var cprx = cnodes.CreateTree(0.0, false, 10);
                    for (j = 1; j <= count; j++)
                    {
                        
                        // After 25 candidates, the search stops once the best one is already more
                        // than 90% as far from its neighbours as the previous winner. For example,
                        // with a previous radius of 3.0 it ends as soon as a candidate beats 2.7.
                        if (j > 25 && rad > Rmax * 0.9)
                            break;

                        u_ = bbox.X.ParameterAt(rnd.NextDouble());
                        v_ = bbox.Y.ParameterAt(rnd.NextDouble());
                        w_ = bbox.Z.ParameterAt(rnd.NextDouble());
                        
                        proximity = new Node3Proximity(new Node3(u_, v_, w_, -1), -1, 1);
                        
                        cprx.SolveProximity(proximity);
                        
                        // DistanceList[0] is read as the distance from the candidate to its
                        // closest existing node.
                        if (proximity.DistanceList[0] > rad)
                        {
                            rad = proximity.DistanceList[0];
                            bu = u_;
                            bv = v_;
                            bw = w_;
                        }
                    }

                    // The winner's radius becomes the bar for the next insertion's early exit.
                    Rmax = rad;
                    
                    // Appending the winner makes it a neighbour that later candidates are measured
                    // against.
                    cnodes.Append(new Node3(bu, bv, bw, -1));
                    
                    // Plane.PointAt turns the plane coordinates back into a world point for the
                    // output.
                    pts.Add(new GH_Point(bbox.Plane.PointAt(bu, bv, bw)));
                }
            }

            DA.SetDataList(0, pts);
        }
    }
}
