/*
 * Hidden developer commands that write fixed clipping, lighting, shadow, axes and grid values into
 * the "Shaded" display mode, then read them back and report a pass or fail. They work in pairs
 * that share only the stored "Shaded" mode: TestJalveTia4 writes and TestJalveTia5 checks, and
 * TestJalveTia2 writes and TestJalveTia3 checks. A checker can only pass after its writer has run
 * and committed through UpdateDisplayMode. Every command returns Success, so a check's outcome
 * shows only in the command-line text. A separate command adds two clipping planes to the document
 * and redraws.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.UI;


namespace Commands.Commands.Developer
{
    /// <summary>
    /// The Hidden style keeps the command out of the normal command listing, but it can still be
    /// run by typing its full English name.
    /// </summary>
    [Rhino.Commands.CommandStyleAttribute(Style.Hidden)]
    public class TestJalveTia4 : Rhino.Commands.Command
    {
        public override string EnglishName { get { return "TestJalveTia4"; } }

        /// <summary>
        /// Writes clipping and lighting options into the "Shaded" mode. TestJalveTia5 reads back
        /// exactly these values, so any change here must be mirrored there.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // The mode is looked up by its name, and the attributes edited below reach the stored
            // mode through the description passed to UpdateDisplayMode.
            DisplayModeDescription modeDescription = DisplayModeDescription.FindByName("Shaded");
            DisplayPipelineAttributes attributes = modeDescription.DisplayAttributes;

            attributes.UseLightColor = true;

            attributes.ShowClippingFills = false;
            attributes.ShowClippingEdges = false;
            attributes.ClippingShadeSelectedPlane = true;
            attributes.ClipSelectionHighlight = false;
            attributes.ClippingPlaneFillColorUsage =
                DisplayPipelineAttributes.ClippingPlaneFillColorUse.Black;
            // Fills are turned off and use Black, yet a fill color is still set and checked. Red,
            // green and blue go to three different color properties, so the checker can tell which
            // one was stored.
            attributes.ClippingFillColor = System.Drawing.Color.Red;
            attributes.ClippingEdgeColorUsage =
                DisplayPipelineAttributes.ClippingEdgeColorUse.NoColor;
            attributes.ClippingEdgeColor = System.Drawing.Color.Green;
            attributes.ClippingShadeColorUsage =
                DisplayPipelineAttributes.ClippingShadeColorUse.BackReverse;
            attributes.ClippingShadeColor = System.Drawing.Color.Blue;
            // Thickness 5 and transparency 50 are read back by TestJalveTia5 as exact integers, so
            // any change must be made in both places.
            attributes.ClippingEdgeThickness = 5;
            attributes.ClippingShadeTransparency = 50;
            attributes.UseSectionStyles = true;

            // This is the single commit step, after all assignments. Lines added after this call
            // would not be part of the stored update.
            DisplayModeDescription.UpdateDisplayMode(modeDescription);

            return Result.Success;
        }
    }

    [Rhino.Commands.CommandStyleAttribute(Style.Hidden)]
    public class TestJalveTia5 : Rhino.Commands.Command
    {
        public override string EnglishName { get { return "TestJalveTia5"; } }

        /// <summary>
        /// Reads the "Shaded" mode fresh and compares each value written by TestJalveTia4, so it is
        /// meant to run after that command.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            DisplayModeDescription modeDescription = DisplayModeDescription.FindByName("Shaded");
            DisplayPipelineAttributes attributes = modeDescription.DisplayAttributes;

            // The flag starts true and any mismatch clears it. There is no early exit, so every
            // property is read, but the message does not say which one differed.
            var check = true; 
            
            if (!attributes.UseLightColor) check = false;

            if (attributes.ShowClippingFills) check = false;
            if (attributes.ShowClippingEdges) check = false;
            if (!attributes.ClippingShadeSelectedPlane) check = false;
            if (attributes.ClipSelectionHighlight) check = false;
            if (attributes.ClippingPlaneFillColorUsage !=
                DisplayPipelineAttributes.ClippingPlaneFillColorUse.Black) check = false;
            // Colors are compared as ARGB integers because System.Drawing Color equality also
            // compares whether a color is named. A color read back as FromArgb(255, 255, 0, 0) is
            // not equal to Color.Red, but both give ToArgb() = -65536.
            if (attributes.ClippingFillColor.ToArgb() != System.Drawing.Color.Red.ToArgb()) check = false;
            if (attributes.ClippingEdgeColorUsage !=
                DisplayPipelineAttributes.ClippingEdgeColorUse.NoColor) check = false;
            if (attributes.ClippingEdgeColor.ToArgb() != System.Drawing.Color.Green.ToArgb()) check = false;
            if (attributes.ClippingShadeColorUsage !=
                DisplayPipelineAttributes.ClippingShadeColorUse.BackReverse) check = false;
            if (attributes.ClippingShadeColor.ToArgb() != System.Drawing.Color.Blue.ToArgb()) check = false;
            if (attributes.ClippingEdgeThickness != 5) check = false; 
            if (attributes.ClippingShadeTransparency != 50) check = false;
            if (!attributes.UseSectionStyles) check = false;

            if (check)
            {
                // The two messages are the only output of the check.
                RhinoApp.WriteLine("Light/Clipping Diaplay Property Success");
            }
            else
            {
                RhinoApp.WriteLine("Light/Clipping Diaplay Property FAILED");
            }

            // Success is returned even when the check failed, so a script calling this command
            // must read the command line to learn the result.
            return Result.Success;
        }

        /// <summary>
        /// Declared inside TestJalveTia5, but as a Command subclass it is still its own command.
        /// </summary>
        [Rhino.Commands.CommandStyleAttribute(Style.Hidden)]
        public class TestJalveTia2 : Rhino.Commands.Command
        {
            public override string EnglishName { get { return "TestJalveTia2"; } }

            /// <summary>
            /// Writes shadow, axes and grid options; TestJalveTia3 checks exactly these numbers, so
            /// both must change together.
            /// </summary>
            protected override Result RunCommand(RhinoDoc doc, RunMode mode)
            {
                // It edits the same "Shaded" mode as TestJalveTia4, so both pairs of commands can
                // be run on one mode without overwriting each other's properties.
                DisplayModeDescription modeDescription = DisplayModeDescription.FindByName("Shaded");
                DisplayPipelineAttributes attributes = modeDescription.DisplayAttributes;

                attributes.ShadowsOn = true;
                attributes.ShadowIntensity = 50;
                // The memory, quality, blur, bias and radius values are arbitrary test numbers
                // that TestJalveTia3 compares exactly with !=.
                attributes.ShadowMemoryUsage = 8192;
                attributes.SkylightShadowQuality = 5;
                attributes.ShadowSoftEdgeQuality = 6;
                attributes.ShadowEdgeBlur = 8;
                attributes.ShadowBiasX = 25;
                attributes.ShadowTransparencyTolerance = 50;
                attributes.ShadowClippingRadius = 2500;
                attributes.ShadowsIgnoreUserDefinedClippingPlanes = true;
                attributes.ShadowIntensity = 50;
                // Shadow color and grid plane color are both red, and the checker compares each by
                // its ARGB value.
                attributes.ShadowColor = System.Drawing.Color.Red;
                attributes.AxesSizePercentage = 50;
                attributes.GridTransparency = 40;
                attributes.GridPlaneTransparency = 30;
                attributes.GridPlaneVisibility =
                    DisplayPipelineAttributes.GridPlaneVisibilityMode.ShownInAllViews;
                attributes.WorldAxesIconColorUsage =
                    DisplayPipelineAttributes.WorldAxesIconColorUse.BackReverse;
                attributes.PlaneUsesGridColor = true;
                attributes.GridPlaneColor = System.Drawing.Color.Red;

                // This commits the shadow and grid changes, which TestJalveTia3 later reads back.
                DisplayModeDescription.UpdateDisplayMode(modeDescription);


                return Result.Success;
            }
        }

        [Rhino.Commands.CommandStyleAttribute(Style.Hidden)]
        public class TestJalveTia3 : Rhino.Commands.Command
        {
            public override string EnglishName { get { return "TestJalveTia3"; } }

            /// <summary>
            /// Checks the values written by TestJalveTia2, so it is meant to run after that
            /// command.
            /// </summary>
            protected override Result RunCommand(RhinoDoc doc, RunMode mode)
            {
                DisplayModeDescription modeDescription = DisplayModeDescription.FindByName("Shaded");
                DisplayPipelineAttributes attributes = modeDescription.DisplayAttributes;
                
                // As in TestJalveTia5, one flag collects all mismatches without stopping early, so
                // all nineteen comparisons always run.
                var check = true; 
                
                if (!attributes.ShadowsOn) 
                {
                    check = false; 
                }
                
                if (attributes.ShadowIntensity != 50) 
                {
                    check = false; 
                }
                if (attributes.ShadowMemoryUsage != 8192) 
                {
                    check = false; 
                }
                if (attributes.SkylightShadowQuality != 5) 
                {
                    check = false; 
                }
                if (attributes.ShadowSoftEdgeQuality != 6) 
                {
                    check = false; 
                }
                if (attributes.ShadowEdgeBlur != 8) 
                {
                    check = false; 
                }
                if (attributes.ShadowBiasX != 25) 
                {
                    check = false; 

                }
                if (attributes.ShadowTransparencyTolerance != 50) 
                {
                    check = false; 
                }
                if (attributes.ShadowClippingRadius != 2500) 
                {
                    check = false; 
                }
                if (!attributes.ShadowsIgnoreUserDefinedClippingPlanes) 
                {
                    check = false; 
                }
                // Repeats the earlier ShadowIntensity check, matching the repeated assignment in
                // TestJalveTia2.
                if (attributes.ShadowIntensity != 50) 
                {
                    check = false; 
                }
                if (attributes.ShadowColor.ToArgb() != System.Drawing.Color.Red.ToArgb()) 
                {
                    check = false; 
                }
                if (attributes.AxesSizePercentage != 50) 
                {
                    check = false; 
                }
                if (attributes.GridTransparency != 40) 
                {
                    check = false; 

                }
                if (attributes.GridPlaneTransparency != 30) 
                {
                    check = false; 
                }
                if (attributes.GridPlaneVisibility !=
                    DisplayPipelineAttributes.GridPlaneVisibilityMode.ShownInAllViews) 
                {
                    check = false; 
                }
                if (attributes.WorldAxesIconColorUsage !=
                    DisplayPipelineAttributes.WorldAxesIconColorUse.BackReverse) 
                {
                    check = false; 
                }
                if (!attributes.PlaneUsesGridColor) 
                {
                    check = false; 
                }
                if (attributes.GridPlaneColor.ToArgb() != System.Drawing.Color.Red.ToArgb()) 
                {
                    check = false; 
                }

                if (check)
                {
                    // This message and the FAILED one below are the only way the result is
                    // reported, because the command returns Success either way.
                    RhinoApp.WriteLine("Shadows/Grid Display Property Success");
                }
                else
                {
                    RhinoApp.WriteLine("Shadows/Grid Display Property FAILED");
                }

                

                return Result.Success;
            }
        }
    }

    [Rhino.Commands.CommandStyleAttribute(Style.Hidden)]
    public class TestAddClippingPlane : Rhino.Commands.Command
    {
        public override string EnglishName { get { return "TestAddClippingPlane"; } }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // The first plane passes through (1,1,1) with normal (1,1,1), so it is tilted against
            // all three axes. It is passed to ClippingPlaneSurface as a Plane.
            Rhino.Geometry.Plane nonCapPlaneSurface =
                new Rhino.Geometry.Plane(
                new Rhino.Geometry.Point3d(1, 1, 1),
                new Rhino.Geometry.Vector3d(1, 1, 1));

            // The second plane lies flat at z = -1 with a Z-up normal. It is wrapped in a
            // PlaneSurface below, so the two clipping planes are built through different
            // constructors.
            Rhino.Geometry.Plane capPlaneSurface =
                new Rhino.Geometry.Plane(
                new Rhino.Geometry.Point3d(-1, -1, -1),
                new Rhino.Geometry.Vector3d(0, 0, 1)
                );

            Rhino.Geometry.PlaneSurface capPlaneSurface2 = new Rhino.Geometry.PlaneSurface(capPlaneSurface);

            Rhino.Geometry.ClippingPlaneSurface nonCapClip = new Rhino.Geometry.ClippingPlaneSurface(nonCapPlaneSurface);
            Rhino.Geometry.ClippingPlaneSurface capClip = new Rhino.Geometry.ClippingPlaneSurface(capPlaneSurface2);

            // The ids returned by Add are not kept, so the new objects are not referenced again in
            // this command.
            doc.Objects.Add(nonCapClip);

            doc.Objects.Add(capClip);
            // The redraw makes both new clipping planes show in the views straight away.
            doc.Views.Redraw();

            return Result.Success;
        }
    }
}
