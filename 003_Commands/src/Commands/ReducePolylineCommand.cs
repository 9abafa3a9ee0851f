/*
 * Simplifies picked polyline curves by dropping segments that lie within a tolerance, either
 * replacing each original or adding the reduced polyline as a new object. The Copy flag and the
 * tolerance persist in command settings between runs, defaulting to No and the model's absolute
 * tolerance. Both the object prompt and the number prompt offer the same Copy toggle. The result
 * is Success when at least one curve was reduced, Failure when a tolerance was entered but nothing
 * was reduced, and Cancel when either prompt was not completed.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

#pragma warning disable 1591

namespace Commands.Commands
{
    public class ReducePolylineCommand : Command
    {
        public override string EnglishName => LOC.COMMANDNAME("ReducePolyline");

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Remains Cancel unless the user gets through both prompts.
            Result rc = Result.Cancel;

            bool copy = Settings.GetBool("Copy", false);
            double tolerance = Settings.GetDouble("Tolerance", doc.ModelAbsoluteTolerance);

            string copy_option_name = Localization.LocalizeCommandOptionName("Copy", 1279);
            // One toggle instance is shared by both getters, so a change made at either prompt
            // carries over to the other.
            var toggleOption = new OptionToggle(copy, Localization.LocalizeCommandOptionValue("No", 1280), Localization.LocalizeCommandOptionValue("Yes", 1281));

            var go = new GetObject();
            go.SetCommandPrompt(Localization.LocalizeString("Select polylines to reduce", 1277));
            go.AddOptionToggle(copy_option_name, ref toggleOption);
            go.GeometryFilter = ObjectType.Curve;
            // At least one curve, with no upper bound; each option click records the toggle and
            // repeats the pick.
            while (GetResult.Option == go.GetMultiple(1, 0))
            {
                copy = toggleOption.CurrentValue;
            }
            if (go.Result() == GetResult.Object && go.ObjectCount > 0)
            {
                var gn = new GetNumber();
                gn.SetCommandPrompt(Localization.LocalizeString("Reduction tolerance", 1278));
                gn.SetDefaultNumber(tolerance);
                // With strict set, the tolerance must be greater than zero, so 0 is refused.
                gn.SetLowerLimit(0.0, true);
                gn.AddOptionToggle(copy_option_name, ref toggleOption);

                while (gn.Get() == GetResult.Option)
                {
                    copy = toggleOption.CurrentValue;
                }
                if (gn.Result() == GetResult.Number)
                {
                    // Starts as Failure so that the result becomes Success only if some curve is
                    // actually reduced.
                    rc = Result.Failure;
                    tolerance = gn.Number();
                    for (int i = 0; i < go.ObjectCount; i++)
                    {
                        var polyline = new Polyline();
                        // Curves that are not polylines, or whose ReduceSegments call removes no
                        // segment, are skipped and left unchanged.
                        if (go.Object(i).Curve().TryGetPolyline(out polyline) &&
                          polyline.ReduceSegments(tolerance) > 0)
                        {
                            rc = Result.Success;
                            if (copy)
                            {
                                doc.Objects.AddPolyline(polyline);
                            }
                            else
                            {
                                // Without Copy, the reduced polyline replaces the original object
                                // under the same id.
                                doc.Objects.Replace(go.Object(i).ObjectId, polyline);
                            }
                        }
                    }
                    doc.Views.Redraw();
                }
            }

            // Saved even after a cancel, so a toggle change made before cancelling is kept; the
            // tolerance is the entered number or the earlier setting.
            Settings.SetBool("Copy", copy);
            Settings.SetDouble("Tolerance", tolerance);

            return rc;
        }
    }
}
