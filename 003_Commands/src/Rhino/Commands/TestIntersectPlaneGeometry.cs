/*
 * Asks for one object and a plane, intersects the object's geometry with that plane at the model
 * tolerance, and adds every resulting curve and point to the document as one group. Both prompts
 * repeat until they get usable input, and cancelling or pressing Enter at either prompt returns
 * that result. The command succeeds only when at least one curve or point was produced.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using Rhino.Input;
using Rhino.Input.Custom;
using System;
using System.Collections.Generic;
using System.Linq;


namespace Rhino.Commands
{
    [CommandStyle(Style.Scriptable)]
    public class TestIntersectPlaneGeometry : Command
    {
        public override string EnglishName => "TestIntersectPlaneGeometry";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            #region Get geometry
            
            GeometryBase geometry = null;
            // Retries when the picked object yields no geometry; the break below exits as soon as
            // geometry is found.
            while (geometry == null)
            {
                GetObject go = new GetObject();
                go.SetCommandPrompt("Select geometry to intersect with plane");
                go.GeometryFilter = ObjectType.AnyObject; // Allow any geometry type

                // Get the object
                go.Get();
                var res = go.CommandResult();
                // Cancel and Nothing are passed straight back as the command's result.
                if (res == Result.Cancel || res == Result.Nothing)
                    return res;

                var obref = go.Object(0);
                geometry = obref.Geometry();

                if (geometry != null) break;
                RhinoApp.WriteLine("Unable to get geometry from selected object. Please try again.");
      
            }
            
            #endregion
            
            #region Get plane

            Plane plane = Plane.Unset;
            while (true)
            {
                var res = RhinoGet.GetPlane(out plane);
                if (res == Result.Cancel || res == Result.Nothing)
                    return res;
                // Needs both a Success result and a valid plane; any other outcome prompts again.
                if (res == Result.Success && plane.IsValid) break;
                RhinoApp.WriteLine("Unable to get a valid plane. Please try again.");
            }

            #endregion
            
            #region Compute intersection

            // Intersect geometry with plane
            bool rc = Rhino.Geometry.Intersect.Intersection.GeometryPlane(
                geometry,
                plane,
                doc.ModelAbsoluteTolerance,
                true, doc,
                out Curve[] intersectionCurves,
                out Point3d[] intersectionPoints);
            
            // A false return from the intersection ends the command with Nothing before anything
            // is added.
            if (!rc)
            {
                RhinoApp.WriteLine("No intersections found.");
                return Result.Nothing;
            }
            
            // Count total intersections
            int totalIntersections = 0;
            // Ids of all added objects are collected so curves and points end up in one group;
            // with 2 curves and 1 point, the group holds 3 objects and the reported count is 3.
            var outputGuids = new List<Guid>();
            
            if (intersectionCurves != null)
            {
                foreach (var curve in intersectionCurves)
                {
                    Guid id = doc.Objects.AddCurve(curve);    
                    outputGuids.Add(id);
                }
                totalIntersections += intersectionCurves.Length;
            }
            
            if (intersectionPoints != null)
            {
                foreach (var pt in intersectionPoints)
                {
                    Guid id = doc.Objects.AddPoint(pt);    
                    outputGuids.Add(id);
                }
                totalIntersections += intersectionPoints.Length;
            }

            // Add all output guids to a group
            if(outputGuids.Count()>0) doc.Groups.Add(outputGuids);
                
            // Report results and redraw
            if (totalIntersections == 0)
            {
                // Reached when the call returned true but both arrays were null or empty; no group
                // was made because no ids were collected.
                RhinoApp.WriteLine("No intersections found.");
                return Result.Nothing;
            }
            else
            {
                RhinoApp.WriteLine($"Added {totalIntersections} intersection result(s)."); 
                // Redraw happens only on this path, where new objects were actually added.
                doc.Views.Redraw();
                return Result.Success;
            }
            #endregion
        }
    }
}
