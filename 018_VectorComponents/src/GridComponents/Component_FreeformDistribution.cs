/*
 * Spreads a requested number of points over a curve, brep or mesh so that they sit roughly evenly
 * apart. SolveInstance converts the guide into one of the three geometry kinds and passes all
 * three references to CreateCloud. CreateCloud seeds points at random inside the guide's bounding
 * box and snaps them onto the guide. It then repeats a relaxation pass: add momentum from the
 * previous pass, push every pair of points apart, snap back onto the guide, and measure how far
 * the points moved. The loop ends on small movement, on a decayed damping factor, or after 1000
 * passes.
 */
using System;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Rhino.Collections;
using Grasshopper.Kernel.Types;

namespace VectorComponents.GridComponents
{
    public class Component_FreeformDistribution : GH_Component
    {
        public Component_FreeformDistribution()
            : base("Freeform Cloud", "FFCloud", "Distribution of points on any object", "Vector", "Grids")
        {
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.secondary | GH_Exposure.obscure; }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get { return null; }
        }
        public override Guid ComponentGuid
        {
            // The GUID identifies the component in saved definitions, so changing it stops those
            // files from finding this component.
            get { return new Guid("{F08233F1-9772-4514-8965-BDE4948503DF}"); }
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.Register_GeometryParam("Guide", "G", "Geometric guide (Curves, Breps or Meshes only)");
            // The default of 20 applies when nothing is connected, and SolveInstance rejects
            // values below 2.
            pManager.Register_IntegerParam("Number", "N", "Number of particles to distribute", 20);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.Register_PointParam("Cloud", "C", "Particle cloud");
        }
        
        protected override void SolveInstance(IGH_DataAccess DA)
        {

            IGH_GeometricGoo guide = null;          
            int N = 0;                              
            // A false GetData means there is no usable input, so the solve ends without output and
            // without a message.
            if (DA.GetData(0, ref guide)) { } else { return; }
            if (DA.GetData(1, ref N)) { } else { return; }

            if (guide.IsValid) { } else { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Invalid guide geometry"); return; }
            // With fewer than two points there is nothing to push apart, so an N of 0 or 1 is
            // reported as an error.
            if (N > 1) { } else { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Cloud needs to have at least 2 particles"); return; }

            Curve crv; Brep brp; Mesh msh;          
            
            crv = null;
            brp = null;
            msh = null;
            // Primary conversions for all three kinds are tried before any secondary one. A guide
            // that is directly a brep or mesh is therefore kept as that kind instead of being
            // turned into a curve by a secondary conversion. CreateCloud and ConstrainPoints test
            // the references in the same curve, brep, mesh order.
            if (GH_Convert.ToCurve_Primary(guide, ref crv)) { }
            else if (GH_Convert.ToBrep_Primary(guide, ref brp)) { }
            else if (GH_Convert.ToMesh_Primary(guide, ref msh)) { }
            else if (GH_Convert.ToCurve_Secondary(guide, ref crv)) {}
            else if (GH_Convert.ToBrep_Secondary(guide, ref brp)) {}
            else if (GH_Convert.ToMesh_Secondary(guide, ref msh)) {}
            else
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Could not convert guide to a curve, brep or mesh");
                return;
            }

            var cloud = CreateCloud(N, crv, brp, msh);      
            if (cloud is null)
                return;
            
            DA.SetDataList(0, cloud);                       
        }
        
        private Point3d[] CreateCloud(int N, Curve crv, Brep brp, Mesh msh)
        {

            BoundingBox bbox = default;                     
            // The array holds N entries (N - 1 + 1).
            Point3d[] curr = new Point3d[N - 1 + 1];        

            // The bounding box only supplies the volume for the random start points, and it is
            // picked in the same curve, brep, mesh order as the conversion.
            if (crv is not null)                            
            {
                bbox = crv.GetBoundingBox(false);       
            }
            else if (brp is not null)
            {
                bbox = brp.GetBoundingBox(false);
            }
            else if (msh is not null)
            {
                bbox = msh.GetBoundingBox(false);
            }

            int i;                                          
            Point3d[] next;                                 
            int j;
            // Dampen scales the repulsion and is multiplied by 0.98 after each pass that does not
            // converge. Since 0.98^456 ≈ 9.98e-5, the check at the top stops the loop at pass 457.
            // At most 456 relaxation passes therefore run, and the 1000 limit is never reached.
            double dampen = 1.0;                            
            double deviation;                               
            // Delta holds each point's momentum from the previous pass. It starts as zero vectors,
            // so the first pass adds nothing.
            Vector3d[] delta = new Vector3d[N - 1 + 1];     
            // The fixed seed makes the start points, and so the output, the same for the same
            // guide and count.
            Random rnd = new Random(3456);                  
            for (i = 0; i <= N - 1; i++)                    
            {
                // PointAt takes normalized box parameters, so three values in [0,1) give a random
                // point inside the box. For example, (0.5, 0.5, 0.5) is the box centre.
                curr[i] = bbox.PointAt(rnd.NextDouble(), rnd.NextDouble(), rnd.NextDouble());
            }

            // Snapping before the loop means the first measured deviation compares positions that
            // are already on the guide.
            ConstrainPoints(curr, crv, brp, msh);
            
            for (j = 1; j <= 1000; j++)
            {
                if (dampen < 1e-4) 
                    break;

                // Point3d is a struct, so Clone copies the coordinates and next can move without
                // altering curr, which MaxDeviation and Motion still read.
                next = (Point3d[])curr.Clone();             

                for (i = 0; i <= next.Length - 1; i++)      
                    next[i] = next[i] + delta[i];

                // The repulsion works in free space and can lift points off the guide, and the
                // ConstrainPoints call that follows puts them back.
                DispersePoints(next, dampen);               

                ConstrainPoints(next, crv, brp, msh);       
                // The deviation covers the whole pass, including momentum and snapping, because it
                // compares against the previous settled positions.
                deviation = MaxDeviation(curr, next);       
                // Half of this pass's net movement becomes the momentum for the next pass.
                delta = Motion(curr, next, 0.5);            

                curr = next;                                
                // The 0.01 limit is in model units and is compared with the largest per-point sum
                // of absolute coordinate changes. A move of (0.004, 0.003, 0.002) sums to 0.009,
                // which would end the loop if it were the largest.
                if (deviation < 0.01)                       
                    break;
                dampen *= 0.98;                             
            }
            
            return curr;
        }
        
        private void DispersePoints(Point3d[] cloud, double dampen)
        {
            // Deltas collects each point's total push from all pairs before any point moves, so
            // the order in which pairs are visited does not change the result.
            Vector3d[] deltas = new Vector3d[cloud.Length - 1 + 1];     
            // The generator is re-seeded on every call, so the same nudges repeat on every pass.
            Random rnd = new Random(54692);                             
            
            // Each unordered pair is visited once, which is why i stops at the second-to-last
            // index.
            for (int i = 0, loopTo = cloud.Length - 2; i <= loopTo; i++)        
            {
                for (int j = i + 1, loopTo1 = cloud.Length - 1; j <= loopTo1; j++)
                {
                    Vector3d delta = cloud[j] - cloud[i];       
                    double len = delta.Length;               
                    // Coincident points give no direction to push along. Point i alone gets a
                    // random nudge with integer components from -10 to 9, because the upper bound
                    // of Next is exclusive.
                    if (len < 1e-64)                         
                        deltas[i] += new Vector3d(rnd.Next(-10, 10), rnd.Next(-10, 10), rnd.Next(-10, 10));
                    else
                    {
                        // Dividing the difference by len cubed leaves a vector along j - i with
                        // length 1/len², an inverse-square push. For example, points 2 apart get a
                        // push of length 0.25. Subtracting it from i and adding it to j moves the
                        // two apart equally.
                        delta /= len * len * len;      
                        deltas[i] = deltas[i] - delta;
                        deltas[j] = deltas[j] + delta;
                    }
                }
            }

            for (int i = 0, loopTo2 = cloud.Length - 1; i <= loopTo2; i++)      
            {
                // Each push is scaled by dampen before it moves the point, so later passes move
                // points less.
                deltas[i] = deltas[i] * dampen;             
                cloud[i] = cloud[i] + deltas[i];
            }
        }
        
        /// <summary>
        /// Projects each point in place onto whichever guide is non-null, testing curve, brep and
        /// mesh in that order. If all three are null, the points are left as they are.
        /// </summary>
        private void ConstrainPoints(Point3d[] cloud, Curve crv, Brep brp, Mesh msh) 
        {
            
            double t;                                       
            if (crv is not null)                            
            {
                for (int i = 0, loopTo = cloud.Length - 1; i <= loopTo; i++)
                {
                    // Projection onto a curve goes through the closest parameter t, and PointAt
                    // then turns t back into a point.
                    crv.ClosestPoint(cloud[i], out t);      
                    cloud[i] = crv.PointAt(t);
                }
            }
            else if (brp is not null)                        
            {
                for (int i = 0, loopTo1 = cloud.Length - 1; i <= loopTo1; i++)
                {
                    cloud[i] = brp.ClosestPoint(cloud[i]);
                }
            }
            else if (msh is not null)                       
            {
                for (int i = 0, loopTo2 = cloud.Length - 1; i <= loopTo2; i++)
                {
                    cloud[i] = msh.ClosestPoint(cloud[i]);
                }
            }

            return;
        }
        
        /// <summary>
        /// Sums the absolute x, y and z changes of all points into one total.
        /// </summary>
        private double Deviation(Point3d[] A, Point3d[] B) 
        {
            double averageCoordInc = 0.0;
            int i;                                          
            for (i = 0; i <= A.Length - 1; i++)             
            {
                averageCoordInc = averageCoordInc + Math.Abs(B[i].X - A[i].X);
                averageCoordInc = averageCoordInc + Math.Abs(B[i].Y - A[i].Y);
                averageCoordInc = averageCoordInc + Math.Abs(B[i].Z - A[i].Z);
            }
            
            return averageCoordInc;
        }
        
        /// <summary>
        /// For each point, sums the absolute x, y and z changes (a Manhattan distance) and returns
        /// the largest over all points. B must have at least as many entries as A.
        /// </summary>
        private double MaxDeviation(Point3d[] A, Point3d[] B) 
        {
            double LargestDistance = 0.0;                   
            double maxDElem;                                
            int i;
            for (i = 0; i <= A.Length - 1; i++)
            {
                maxDElem = 0.0;                             
                maxDElem = maxDElem + Math.Abs(B[i].X - A[i].X);
                maxDElem = maxDElem + Math.Abs(B[i].Y - A[i].Y);
                maxDElem = maxDElem + Math.Abs(B[i].Z - A[i].Z);
                LargestDistance = Math.Max(LargestDistance, maxDElem);
            }

            return LargestDistance;
        }
        
        /// <summary>
        /// Returns (B - A) scaled by dampen for each point. CreateCloud passes 0.5 and adds the
        /// result to the next pass's start positions.
        /// </summary>
        private Vector3d[] Motion(Point3d[] A, Point3d[] B, double dampen) 
        {
            Vector3d[] velocity = new Vector3d[A.Length - 1 + 1];       
            for (int i = 0, loopTo = A.Length - 1; i <= loopTo; i++)
                velocity[i] = (B[i] - A[i]) * dampen;           
            return velocity;
        }
    }
}
