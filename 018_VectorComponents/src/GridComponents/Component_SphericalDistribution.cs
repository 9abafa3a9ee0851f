/*
 * Places N points on a sphere with a given centre and radius so they spread roughly evenly, and
 * outputs each point with its outward unit normal. SolveInstance validates the inputs, gets a
 * unit-sphere cloud from CreateCloud and scales it by the radius around the centre. CreateCloud
 * starts from random points in a cube and projects them onto the unit sphere. It then repeats
 * passes that add momentum, push every pair apart, renormalise to unit length and measure
 * movement. This continues until the largest movement falls below 0.005 or 10000 passes have run.
 * Points use the nested P struct, whose Add, Mul and Div change the value in place.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper.Kernel.Types;
using VectorComponents.My.Resources;

namespace VectorComponents.GridComponents
{
    public partial class Component_SphericalDistribution : GH_Component
    {
        public Component_SphericalDistribution()
            : base("Spherical Cloud", "SphCloud", "Distribution of points on a sphere", "Vector", "Grids")
        {
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.secondary | GH_Exposure.obscure; }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get { return Resources.Default_24x24_SphericalDistribution; }
        }

        public override Guid ComponentGuid
        {
            // The GUID identifies the component in saved definitions, so it has to stay the same
            // for those files to load it.
            get { return new Guid("{FD68754E-6C60-44b2-9927-0A58146E0250}"); }
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.Register_PointParam("Center", "C", "Center of sphere", Point3d.Origin);
            pManager.Register_DoubleParam("Radius", "R", "Radius of sphere", 10.0);
            pManager.Register_IntegerParam("Count", "N", "Number of particles to distribute", 20);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.Register_PointParam("Cloud", "C", "Particle cloud");
            pManager.Register_VectorParam("Normals", "N", "Particle normals");
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            
            // Point3d.Unset is only a starting value, and GetData overwrites it when the input
            // holds a point.
            Point3d center = Point3d.Unset; 
            double r = 0.0;                 
            int N = 0;                      
            P[] cloud;                      
            List<GH_Vector> nrmlst;        
            List<GH_Point> ptslst;         
            
            if (DA.GetData(0, ref center)) { } else { return; }
            if (DA.GetData(1, ref r)) { } else { return; }
            if (DA.GetData(2, ref N)) { } else { return; }
            
            if (center.IsValid) { } else { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Invalid center point"); return; }
            // A radius of zero or less would collapse every point onto the centre or mirror the
            // cloud through it, so it is rejected.
            if (r > 0.0) { } else { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Sphere radius must be larger than zero"); return; }
            if (N > 1) { } else { AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Cloud needs to have at least 2 particles"); return; }
            
            cloud = CreateCloud(N);
            if (cloud is null) { return; }                  
            // The capacity is N because one point and one normal are added for each cloud entry.
            ptslst = new List<GH_Point>(N);                 
            nrmlst = new List<GH_Vector>(N);
            
            for (int i = 0, loopTo = cloud.Length - 1; i <= loopTo; i++)
            {
                // Each unit-sphere coordinate is scaled by r and offset by the centre. For
                // example, centre (0,0,0), r 10 and unit point (0,0.6,0.8) give (0,6,8).
                Point3d pt = new Point3d(center.X + r * cloud[i].x, center.Y + r * cloud[i].y, center.Z + r * cloud[i].z);
                
                // Because the point lies on the sphere, pt minus centre points outward, and
                // Unitize brings it back to length 1, so (0,6,8) gives (0,0.6,0.8).
                Vector3d nrm = pt - center;
                nrm.Unitize();
                
                ptslst.Add(new GH_Point(pt));
                nrmlst.Add(new GH_Vector(nrm));
            }
            
            DA.SetDataList(0, ptslst);
            DA.SetDataList(1, nrmlst);
            
        }
        // General and complicated function for creating dispersed particles on a sphere
        private P[] CreateCloud(int N)
        {
            // Both arrays are N long; motion starts as all zero structs, so the first pass adds no
            // momentum.
            P[] curr = new P[N - 1 + 1];                
            int i, j;
            P[] motion = new P[N - 1 + 1];                
            double error;
            P[] next;
            // The fixed seed makes the cloud identical for the same N on every solve.
            Random rnd = new Random(3456);                  
            for (i = 0; i <= N - 1; i++)                    
            {
                // 2·NextDouble()−1 maps [0,1) to [-1,1), so the start points fill the cube around
                // the origin.
                curr[i].x = 2.0 * rnd.NextDouble() - 1.0;   
                curr[i].y = 2.0 * rnd.NextDouble() - 1.0;
                curr[i].z = 2.0 * rnd.NextDouble() - 1.0;
            }

            // Projecting before the loop puts curr on the unit sphere before the first comparison.
            ConstrainPoints(curr);  
            
            
            // No damping decays here, so the loop ends only on the 0.005 threshold or after 10000
            // passes.
            for (j = 1; j <= 10000; j++)
            {
                // P is a struct, so Clone copies the values and next can change without touching
                // curr.
                next = (P[])curr.Clone();
                
                for (i = 0; i <= next.Length - 1; i++)
                    next[i].Add(motion[i]);                  

                // The repulsion moves points off the sphere, and ConstrainPoints projects them
                // back onto it.
                DispersePoints(next);                      
                ConstrainPoints(next);                     
                
                // The error includes momentum and projection because it compares with the previous
                // settled positions.
                error = MaxDeviation(curr, next);          
                
                // Half of the pass's net movement is carried into the next pass as momentum.
                motion = Motion(curr, next, 0.5);            
                
                curr = next;                               
                // The tolerance applies to the unit sphere before scaling, so with r = 10 it
                // corresponds to movements of about 0.05 in model units.
                if (error < 0.005)                          
                    break;
            }
            
            return curr;
        }
        
        private void DispersePoints(P[] cloud)
        {
            // All pushes are gathered before any point moves, so the result does not depend on the
            // order of the pairs.
            P[] deltas = new P[cloud.Length - 1 + 1];       
            // The generator is re-seeded on every call, so the nudges for coincident points repeat
            // on each pass.
            Random rnd = new Random(54692);                 
            int i, j;                                       
            P delta;                                        
            double LenSqr;                                  
            for (i = 0; i <= cloud.Length - 2; i++)         
            {
                for (j = i + 1; j <= cloud.Length - 1; j++)
                {
                    // P(A, B) gives B - A, the vector from point i to point j.
                    delta = new P(cloud[i], cloud[j]);      
                    LenSqr = delta.LengthSquared();         
                    // Points closer than 1e-16 (a squared length below 1e-32) count as coincident.
                    // Point i then gets a random nudge with integer components from -20 to 19.
                    if (LenSqr < 1e-32)                     
                    {
                        deltas[i].Add(rnd.Next(-20, 20), rnd.Next(-20, 20), rnd.Next(-20, 20));
                    }
                    else
                    {
                        // Dividing by the squared length leaves a vector along j - i with length
                        // 1/len, an inverse-distance push. For example, points 0.5 apart get a
                        // push of length 2. Point j moves away along it, and point i receives the
                        // negated copy.
                        delta.Div(LenSqr);                  
                        deltas[j].Add(delta);
                        
                        delta.Mul(-1.0);                    
                        deltas[i].Add(delta);
                    }
                }
            }
            
            for (i = 0; i <= cloud.Length - 1; i++)         
            {
                // Every accumulated push is cut to 80% before it moves its point.
                deltas[i].Mul(0.80);                        
                cloud[i].Add(deltas[i]);             
            }
        }
        

        /// <summary>
        /// Scales each point to unit length, which projects it onto the unit sphere along its
        /// direction from the origin.
        /// </summary>
        private void ConstrainPoints(P[] cloud) 
        {
            int i;
            double tmp;
            for (i = 0; i <= cloud.Length - 1; i++)         
            {
                tmp = cloud[i].Length();                    
                // A point exactly at the origin has no direction, so it is placed at (1,0,0)
                // instead of being divided by zero.
                if (tmp == 0.0)                             
                {
                    cloud[i].x = 1.0;
                    cloud[i].y = 0.0;
                    cloud[i].z = 0.0;
                }
                else
                {
                    cloud[i].Div(tmp);                      
                }
            }
        }
        
        /// <summary>
        /// Sums the absolute x, y and z changes of all points into one total.
        /// </summary>
        private double Deviation(P[] A, P[] B) 
        {
            double averageCoordInc = 0.0;                   
            int i;
            for (i = 0; i <= A.Length - 1; i++)             
            {
                averageCoordInc = averageCoordInc + Math.Abs(B[i].x - A[i].x);
                averageCoordInc = averageCoordInc + Math.Abs(B[i].y - A[i].y);
                averageCoordInc = averageCoordInc + Math.Abs(B[i].z - A[i].z);
            }

            return averageCoordInc;
        }


        /// <summary>
        /// For each point, sums the absolute x, y and z changes and keeps the largest. For example,
        /// a move of (0.002, 0.001, 0.001) scores 0.004.
        /// </summary>
        private double MaxDeviation(P[] A, P[] B) 
        {
            double LargestDistance = 0.0;                   
            double maxDElem;                                
            int i;
            for (i = 0; i <= A.Length - 1; i++)
            {
                maxDElem = 0.0;                             
                maxDElem = maxDElem + Math.Abs(B[i].x - A[i].x);
                maxDElem = maxDElem + Math.Abs(B[i].y - A[i].y);
                maxDElem = maxDElem + Math.Abs(B[i].z - A[i].z);
                LargestDistance = Math.Max(LargestDistance, maxDElem);  
            }
            
            return LargestDistance;
        }
        
        /// <summary>
        /// A mutable value type with three doubles, used both for positions and for displacement
        /// vectors. Its methods change the instance they are called on, so they must be called on a
        /// variable or array element and not on a copy.
        /// </summary>
        public struct P
        {
            public double x;
            public double y;
            public double z;
            
            public P(double nx, double ny, double nz)
            {
                x = nx;
                y = ny;
                z = nz;
            }
            public P(P other)
            {
                x = other.x;
                y = other.y;
                z = other.z;
            }
            /// <summary>
            /// Builds the difference B - A, pointing from A towards B.
            /// </summary>
            public P(P A, P B)
            {
                x = B.x - A.x;
                y = B.y - A.y;
                z = B.z - A.z;
            }
            public double Distance(P other)
            {
                double dx = x - other.x;
                double dy = y - other.y;
                double dz = z - other.z;
                return Math.Sqrt((dx * dx) + (dy * dy) + (dz * dz));
            }
            public double DistanceSquared(P other)
            {
                double dx = x - other.x;
                double dy = y - other.y;
                double dz = z - other.z;
                return (dx * dx) + (dy * dy) + (dz * dz);
            }
            public double Length()
            {
                return Math.Sqrt((x * x) + (y * y) + (z * z));
            }
            public double LengthSquared()
            {
                return (x * x) + (y * y) + (z * z);
            }

            public void Add(P other)
            {
                x = x + other.x;
                y = y + other.y;
                z = z + other.z;
            }
            public void Add(double ax, double ay, double az)
            {
                x = x + ax;
                y = y + ay;
                z = z + az;
            }
            public void Mul(double factor)
            {
                x = x * factor;
                y = y * factor;
                z = z * factor;
            }
            /// <summary>
            /// Multiplies by the reciprocal, so a factor of zero gives infinite or NaN coordinates.
            /// ConstrainPoints and DispersePoints test for zero or near-zero lengths before calling
            /// it.
            /// </summary>
            public void Div(double factor)
            {
                Mul(1.0 / factor);
            }
        }

    }

}
