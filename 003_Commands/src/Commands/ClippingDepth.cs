/*
 * Lets the user pick one or more clipping planes and edit their clipping depth and depth-enabled
 * setting from the command line. The first clipping plane in the selection supplies the starting
 * option values, and a scan of the others marks each option as varying when the planes disagree.
 * Each option the user picks is written to every selected clipping plane at once, followed by a
 * redraw. The loop runs inside one undo record, so all edits can be undone together.
 */
using System;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands
{
    public class ClippingDepth : Command
    {
        public override string EnglishName => LOC.COMMANDNAME("ClippingPlaneDepth");

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            GetObject gor = new GetObject();
            gor.SetCommandPrompt(Localization.LocalizeString("Select clipping planes", 2385));
            // A minimum of 1 and a maximum of 0 require at least one object and set no upper
            // limit.
            gor.GetMultiple(1, 0);
            if (gor.Result() != GetResult.Object)
                return Result.Cancel;

            ObjRef[] objref = gor.Objects();
            // get defaults
            ClippingPlaneObject first = objref.Select(o => o?.Object() as ClippingPlaneObject).FirstOrDefault(p => p != null);
            if (first == null) return Result.Cancel;

            double depth = first.ClippingPlaneGeometry.PlaneDepth;
            bool enabled = first.ClippingPlaneGeometry.PlaneDepthEnabled;
            bool depthVaries = false;
            bool enabledVaries = false;
            foreach (var obj in objref)
            {
                ClippingPlaneObject plane = obj.Object() as ClippingPlaneObject;
                if (plane == null) continue;
                // Once both flags are set, the scan stops early, since nothing more can change
                // them.
                if (!depthVaries && !RhinoMath.EpsilonEquals(plane.ClippingPlaneGeometry.PlaneDepth, first.ClippingPlaneGeometry.PlaneDepth, RhinoMath.ZeroTolerance))
                {
                    depthVaries = true;
                }
                if (!enabledVaries && first.ClippingPlaneGeometry.PlaneDepthEnabled != plane.ClippingPlaneGeometry.PlaneDepthEnabled)
                {
                    enabledVaries = true;
                }
                if (depthVaries && enabledVaries)
                    break;
            }

            string onString = Localization.LocalizeString("On", 2418);
            string offString = Localization.LocalizeString("Off", 2513);

            // The record is ended after the loop only when a nonzero serial number was returned.
            uint sn = doc.BeginUndoRecord("ClippingPlaneDepth");
            // The depth option accepts values from 0 up to double.MaxValue.
            OptionDouble optionDepth = new OptionDouble(depth, 0, double.MaxValue);
            OptionToggle optionEnabled = new OptionToggle(enabled, offString, onString);

            GetOption go = new GetOption();
            go.SetCommandPrompt(Localization.LocalizeString("Select clipping depth options", 2515));
            while (true)
            {
                go.ClearCommandOptions();

                int optDepth = go.AddOptionDouble(Localization.LocalizeString("Depth", 2514), ref optionDepth);
                go.SetOptionVaries(optDepth, depthVaries);
                int optEnabled = go.AddOptionToggle(Localization.LocalizeString("DepthEnabled", 2516), ref optionEnabled);
                go.SetOptionVaries(optEnabled, enabledVaries);

                var rc = go.Get();
                // Any result other than an option, such as Enter or Escape, ends the loop, and the
                // command still returns Success with the edits kept.
                if (rc != GetResult.Option)
                    break;

                foreach (var obj in objref)
                {
                    var plane = obj.Object() as ClippingPlaneObject;
                    if (plane == null) continue;
                    // Only the property matching the chosen option is written, so a plane's other
                    // setting keeps its own value.
                    if (go.OptionIndex() == optDepth)
                        plane.ClippingPlaneGeometry.PlaneDepth = optionDepth.CurrentValue;
                    if (go.OptionIndex() == optEnabled)
                        plane.ClippingPlaneGeometry.PlaneDepthEnabled = optionEnabled.CurrentValue;
                    plane.CommitChanges();
                    doc.Objects.Replace(obj, plane);
                }
                doc.Views.Redraw();
            }

            if (sn > 0)
                doc.EndUndoRecord(sn);
            return Result.Success;
        }
    }
}
