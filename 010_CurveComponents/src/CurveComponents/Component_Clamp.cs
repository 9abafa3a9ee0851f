/*
 * Clamps one input item into a numeric domain, which defaults to 0 to 1, by dispatching on the
 * item's quick-cast type. SolveInstance reads the value and the domain and stops silently when
 * either is missing. It then applies the same min-then-max step to a number, to each coordinate of
 * a point or vector, to each colour channel, to both ends of an interval, or to text after
 * converting it to a number. Types with no branch get an error message and no output.
 */
using System;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;

namespace CurveComponents
{
    /// <summary>
    /// Restricts a number to a domain
    /// </summary>
    public class Component_Clamp : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the Component_Clamp class.
        /// </summary>
        public Component_Clamp()
          : base("Clamp", "Clamp", "Restrict a number between two numeric extremes.", "Maths", "Util")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddGenericParameter("Value", "V", "Item to restrict between two numeric extremes", GH_ParamAccess.item);
            // This domain applies when nothing is wired to D.
            pManager.AddIntervalParameter("Domain", "D", "Domain between two numberic extremes", GH_ParamAccess.item, new Interval(0, 1));
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddGenericParameter("Clamped", "C", "Clamped value", GH_ParamAccess.item);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Gather input data
            IGH_QuickCast input = null;
            var domain = Interval.Unset;
            if (!DA.GetData(0, ref input)) return;
            if (null == input) return;
            if (!DA.GetData(1, ref domain)) return;
            // An unusable domain ends the solve without a message.
            if (domain == Interval.Unset) return;

            // Each branch computes Max(Min(x, T1), T0): with domain 0 to 1, 1.5 becomes 1 and -0.2
            // becomes 0. If T0 is above T1, the Max wins and every value becomes T0.
            switch (input.QC_Type)
            {
                case GH_QuickCastType.@int:
                    {
                        var integer = input.QC_Int();
                        // Math.Min promotes the int to double and the cast truncates: with domain
                        // 0 to 2.5, an input of 7 gives 2.5 and then 2.
                        DA.SetData(0, (int)Math.Max(Math.Min(integer, domain.T1), domain.T0));
                    }
                    break;
                case GH_QuickCastType.num:
                    {
                        var number = input.QC_Num();
                        DA.SetData(0, Math.Max(Math.Min(number, domain.T1), domain.T0));
                    }
                    break;
                case GH_QuickCastType.pt:
                    {
                        var point = input.QC_Pt();
                        // Each coordinate is clamped on its own, so the point is pushed into the
                        // cube the domain spans on all three axes; it is not moved along a line.
                        point.X = Math.Max(Math.Min(point.X, domain.T1), domain.T0);
                        point.Y = Math.Max(Math.Min(point.Y, domain.T1), domain.T0);
                        point.Z = Math.Max(Math.Min(point.Z, domain.T1), domain.T0);
                        DA.SetData(0, point);
                    }
                    break;
                case GH_QuickCastType.vec:
                    {
                        var vector = input.QC_Vec();
                        vector.X = Math.Max(Math.Min(vector.X, domain.T1), domain.T0);
                        vector.Y = Math.Max(Math.Min(vector.Y, domain.T1), domain.T0);
                        vector.Z = Math.Max(Math.Min(vector.Z, domain.T1), domain.T0);
                        DA.SetData(0, vector);
                    }
                    break;
                case GH_QuickCastType.col:
                    {
                        var color = input.QC_Col();
                        // The 0 to 255 channels, alpha included, go through the same domain: with
                        // the default 0 to 1, a red of 200 becomes 1.
                        var r = (byte)Math.Max(Math.Min(color.R, domain.T1), domain.T0);
                        var g = (byte)Math.Max(Math.Min(color.G, domain.T1), domain.T0);
                        var b = (byte)Math.Max(Math.Min(color.B, domain.T1), domain.T0);
                        var a = (byte)Math.Max(Math.Min(color.A, domain.T1), domain.T0);
                        DA.SetData(0, System.Drawing.Color.FromArgb(a, r, g, b));
                    }
                    break;
                case GH_QuickCastType.interval:
                    {
                        var interval = input.QC_Interval();
                        // The two ends are clamped separately, so an interval wholly outside the
                        // domain collapses: 2 to 3 under 0 to 1 becomes 1 to 1.
                        var t0 = Math.Max(Math.Min(interval.T0, domain.T1), domain.T0);
                        var t1 = Math.Max(Math.Min(interval.T1, domain.T1), domain.T0);
                        DA.SetData(0, new Interval(t0, t1));
                    }
                    break;
                case GH_QuickCastType.text:
                    {
                        var textValue = new GH_Number();
                        // Text is converted to a number before clamping. If conversion fails, the
                        // error branch reports it.
                        if (GH_Convert.ToGHNumber(input.QC_Text(), GH_Conversion.Both, ref textValue))
                        {
                            // A successful conversion yields a double, so text input always comes
                            // out as a number.
                            var number = textValue.Value;
                            DA.SetData(0, Math.Max(Math.Min(number, domain.T1), domain.T0));
                        }
                        else
                            AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Could not cast the text value to a number");
                    }
                    break;
                default:
                    // Any quick-cast type without a branch above lands here, and the output stays
                    // empty.
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Operation can not be performed on this item");
                    break;
            }
        }

        /// <summary>
        /// Exposure
        /// </summary>
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.tertiary; }
        }

        /// <summary>
        /// Unique identifier
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("{116df248-630e-4045-8c81-58693d1ff3a4}"); }
        }

        /// <summary>
        /// Icon
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get { return Properties.Resources.ClampValues_24x24; }
        }
    }
}
