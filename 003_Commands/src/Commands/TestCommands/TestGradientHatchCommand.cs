/*
 * Lets the user pick hatches, hides them, and hands copies of them to a
 * GradientHatchPreviewConduit along with start and end points, colors, style, repeat and middle
 * color stops, which a command-line option loop then edits. The starting values come from saved
 * settings and the combined bounding box. Any gradient already on a selected hatch overrides them,
 * and the last such hatch wins. When the loop ends, the conduit is disabled and the hatches are
 * shown again. If the prompt ended successfully, the conduit's gradient, or null after
 * RemoveGradient, is set on every hatch and each document object is replaced.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Rhino;
using Rhino.Display;
using Rhino.Runtime;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.DocObjects;
using Rhino.ApplicationSettings;
using Rhino.UI;

namespace Commands.Commands.TestCommands
{
    [CommandStyle(Style.Hidden)]
    public class TestGradientHatchCommand : Command
    {
        public override string EnglishName => "TestGradientHatch";


        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Passing false for acceptNothing means pressing Enter with nothing selected is not
            // accepted as a result.
            Result rc = RhinoGet.GetMultipleObjects("Select hatches", false, ObjectType.Hatch, out ObjRef[] hatchrefs);
            if(rc != Result.Success)
                return rc;
            if (hatchrefs == null||hatchrefs.Length<1)
                return Result.Cancel;
            List<Hatch> hatches = new List<Hatch>();
            foreach (var hatchref in hatchrefs) 
            {
                var hatch = hatchref.Hatch();
                if (hatch != null)
                    hatches.Add(hatch);    
            }

            if (hatches.Count < 1)
                return Result.Cancel;
            // The final commit loop indexes hatches[i] alongside hatchrefs[i], so the two lists
            // must stay the same length and order; any reference that yields no hatch aborts the
            // command.
            if (hatchrefs.Length != hatches.Count)
                return Result.Failure;


            GradientHatchPreviewConduit previewConduit = new GradientHatchPreviewConduit();
            previewConduit.StartColor = Settings.GetColor("StartColor", Color.FromArgb(0, 255, 0));
            previewConduit.EndColor = Settings.GetColor("EndColor", Color.FromArgb(0, 0, 255));
            previewConduit.Linear = Settings.GetBool("Linear", true);
            
            // Starting from Unset lets the first Union adopt the first hatch's box unchanged.
            BoundingBox bbox = BoundingBox.Unset;
            foreach (var hatch in hatches)
                bbox.Union(hatch.GetBoundingBox(true));
            // Linear runs corner to corner, while radial starts at the center with the far corner
            // on its edge; for a box from (0,0,0) to (10,4,0), linear goes (0,0,0) to (10,4,0) and
            // radial goes (5,2,0) to (10,4,0).
            previewConduit.StartPoint = previewConduit.Linear ? bbox.Min : bbox.Center;
            previewConduit.EndPoint = bbox.Max;

           
            // The originals stay hidden for the whole option loop and are shown again after the
            // loop, whichever way it ends.
            foreach (var hatchref in hatchrefs)
                doc.Objects.Hide(hatchref, false);
            
            // Hatches without a gradient keep the defaults set above; when several have one, each
            // overwrites the conduit values, so the last one listed decides.
            foreach (var hatch in hatches)
            { 
                var gradient = hatch.GetGradientFill();
                if (gradient == null || gradient.GradientType == GradientType.None)
                    continue;
                
                previewConduit.Linear = gradient.GradientType == GradientType.Linear;
                var stops = gradient.GetColorStops();
                // With fewer than two stops, the colors from settings are kept; otherwise the
                // first and last stops become the end colors and only the stops between them are
                // passed as middle stops, so two stops give an empty middle list.
                if (stops.Length > 1)
                {
                    previewConduit.StartColor = stops[0].Color;
                    previewConduit.EndColor = stops[stops.Length - 1].Color;
                    List<ColorStop> mid = new List<ColorStop>();
                    for (var i = 1; i < stops.Length - 1; i++)
                    {
                        mid.Add(stops[i]);
                    }
                    previewConduit.SetMidStops(mid);
                }
                if(gradient.StartPoint.IsValid)
                    previewConduit.StartPoint= gradient.StartPoint;
                if (gradient.EndPoint.IsValid)
                    previewConduit.EndPoint = gradient.EndPoint;
                previewConduit.Repeat = gradient.Repeat;
            }
            previewConduit.SetHatches(hatches);
            previewConduit.Enabled = true;

            GetOption go = new GetOption();
            go.SetCommandPrompt("Gradient");
            int startpoint_option_index = go.AddOption("StartPoint");
            int startcolor_option_index = go.AddOption("StartColor");
            int endpoint_option_index = go.AddOption("EndPoint");
            int endcolor_option_index = go.AddOption("EndColor");
            // False shows as Radial and true as Linear, matching the conduit's Linear flag.
            OptionToggle linear = new OptionToggle(previewConduit.Linear, "Radial", "Linear");
            go.AddOptionToggle("Style", ref linear);
            int addstop_option_index = go.AddOption("AddStop");
            int removestop_option_index = go.AddOption("RemoveStop");
            OptionDouble repeat = new OptionDouble(previewConduit.Repeat, -1000, 1000);
            go.AddOptionDouble("Repeat", ref repeat);
            int removegradient_option_index = go.AddOption("RemoveGradient");
            // Accepting nothing lets Enter end the loop below without choosing an option.
            go.AcceptNothing(true);
            doc.Views.Redraw();
            bool result = true;
            bool using_yak = HostUtils.RunningOnWindows;
            // Any result other than an option, such as Enter or Escape, ends the editing loop.
            while (go.Get() == GetResult.Option)
            { 
                // Get updates toggle and number options in place, so their current values are
                // copied on every pass, whatever option was picked.
                previewConduit.Linear = linear.CurrentValue;
                previewConduit.Repeat = repeat.CurrentValue;
                int index = go.OptionIndex();
                
                if (index == startpoint_option_index)
                {
                    GetPoint gp1 = new GetPoint();
                    gp1.SetCommandPrompt("Gradient Start Point");
                    var point = previewConduit.StartPoint;
                    // The conduit follows the mouse while picking. On a successful pick the last
                    // tracked position remains; on cancel the saved point is restored.
                    gp1.MouseMove += (s, e) => { previewConduit.StartPoint = e.Point;};
                    if (gp1.Get() != GetResult.Point)
                    {

                        previewConduit.StartPoint =point;
                    }
                }
               
                if(index==startcolor_option_index)
                {
                    Color4f tmp = new Color4f(previewConduit.StartColor);
                    // The color is changed only when the dialog returns true, so cancelling keeps
                    // the old color.
                    if (Dialogs.ShowColorDialog(ref tmp, using_yak))
                        previewConduit.StartColor = tmp.AsSystemColor();
                }
                if (index == endcolor_option_index)
                {
                    Color4f tmp = new Color4f(previewConduit.EndColor);
                    if (Dialogs.ShowColorDialog(ref tmp, using_yak))
                        previewConduit.EndColor = tmp.AsSystemColor();
                }

                if (index == endpoint_option_index)
                {
                    
                    GetPoint gp = new GetPoint();
                    gp.SetCommandPrompt("Gradient End Point");
                    var point = previewConduit.EndPoint;
                    // Same live tracking and restore-on-cancel pattern as for the start point.
                    gp.MouseMove += (s, e) => { previewConduit.EndPoint = e.Point; };
                    if (gp.Get() != GetResult.Point)
                    {
                        
                        previewConduit.EndPoint = point;
                    }
                    
                }
                if (index == addstop_option_index)
                {
                    // The dialog starts at the start color. The current middle stops are saved in
                    // mid so a cancelled pick can restore them.
                    Color4f tmp = new Color4f(previewConduit.StartColor);
                    var gradient = previewConduit.GetColorGradient();
                    var stops = gradient.GetColorStops();
                    List<ColorStop> mid = new List<ColorStop>();
                    for (var i = 1; i < stops.Length - 1; i++)
                        mid.Add(stops[i]);
                    if (Dialogs.ShowColorDialog(ref tmp, using_yak))
                    { 
                        GetPoint gp = new GetPoint();
                        // Picking is constrained to the gradient line, so ClosestParameter below
                        // gives a position along it.
                        gp.Constrain(new Line(previewConduit.StartPoint, previewConduit.EndPoint));
                        gp.MouseMove += (s, e) =>
                        {
                            Line line = new Line(previewConduit.StartPoint, previewConduit.EndPoint);
                            double t = line.ClosestParameter(e.Point);
                            
                            // Positions within 0.001 of either end are ignored so a new stop never
                            // lands on the end stops.
                            if (t > 0.001&&t<0.999)
                            {
                                // Each mouse move rebuilds from the saved mid list, so only one
                                // new stop is ever added, kept sorted by position; for example,
                                // with middle stops at 0.3 and 0.7, t = 0.5 is inserted at index
                                // 1.
                                List<ColorStop> list = new List<ColorStop>(mid);
                                ColorStop stop = new ColorStop(tmp.AsSystemColor(), t);
                                bool inserted = false;
                                for(int i=0;i<list.Count;i++)
                                {
                                    if(t<list[i].Position)
                                    {
                                       
                                        list.Insert(i,stop);
                                        inserted= true;
                                        break;
                                    }
                                }
                                if(!inserted)
                                    list.Add(stop);
                                previewConduit.SetMidStops(list);
                            }
                        };
                        if (gp.Get() != GetResult.Point)
                        {

                            // A cancelled pick drops the stop previewed during mouse moves.
                            previewConduit.SetMidStops(mid);
                        }
                    }
                }
                if(index==removestop_option_index)
                {
                    var stops = previewConduit.GetColorGradient().GetColorStops();
                    // More than two stops means at least one middle stop exists; the end stops are
                    // never removable.
                    if(stops.Length>2)
                    {
                        GetPoint gp=new GetPoint();
                        gp.SetCommandPrompt("Select stop to remove");
                        Line line = new Line(previewConduit.StartPoint, previewConduit.EndPoint);
                        if(gp.Get()==GetResult.Point)
                        {
                            var view=gp.View();
                            if (view!=null)
                            {
                                // Distances are measured in screen pixels, so the pick radius
                                // matches the pickbox regardless of zoom.
                                var xform=view.ActiveViewport.GetTransform(CoordinateSystem.World, CoordinateSystem.Screen);
                                var point=gp.Point();
                                Point2d pt1 = new Point2d(xform * point);
                                for(var i = 1;i < stops.Length-1;i++)
                                {
                                    // Stop positions are line parameters, so PointAt maps each
                                    // middle stop back to its world location on the gradient line.
                                    var pt2 = line.PointAt(stops[i].Position);
                                    Point2d pt = new Point2d(xform * pt2);
                                    // Only the first middle stop within the pickbox radius is
                                    // removed.
                                    if (pt1.DistanceTo(pt) <= ModelAidSettings.MousePickboxRadius)
                                    {
                                        List<ColorStop> list = new List<ColorStop>();
                                        for(var j = 1;j < stops.Length-1;j++)
                                        {
                                            if (j == i)
                                                continue;
                                            list.Add(stops[j]);
                                        }
                                        previewConduit.SetMidStops(list);
                                        break;
                                    }
                                }
                            }
                        }
                    }
                }
                if (index==removegradient_option_index)
                {
                    // Clearing result makes the commit step below pass a null gradient to
                    // SetGradientFill.
                    result = false;  
                    break;
                }
                doc.Views.Redraw();
            }
            // The preview is switched off and its hatches released before the hidden originals are
            // shown again.
            previewConduit.Enabled = false;
            previewConduit.SetHatches(null);
            foreach (var hatchref in hatchrefs)
                doc.Objects.Show(hatchref, false);

            // On any other result, such as Escape, the hatches and settings are left unchanged. On
            // success, the colors and style are saved for the next run, which reads them at the
            // start.
            if(go.CommandResult() == Result.Success)
            {
                Settings.SetColor("StartColor", previewConduit.StartColor);
                Settings.SetColor("EndColor", previewConduit.EndColor);
                Settings.SetBool("Linear", previewConduit.Linear);
                var gradient = result ? previewConduit.GetColorGradient() : null;
                for(int i=0;i<hatchrefs.Length;i++)
                {
                    // Each hatch from the selection gets the same gradient, and Replace swaps the
                    // document object for the modified copy.
                    hatches[i].SetGradientFill(gradient);
                    doc.Objects.Replace(hatchrefs[i], hatches[i]);
                }
            }
            doc.Views.Redraw();
            // Success is returned even when the edit was cancelled at the prompt.
            return Result.Success;
        }
    }
}
