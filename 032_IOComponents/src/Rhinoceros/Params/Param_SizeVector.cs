/*
 * A vector parameter that also accepts a single number and turns it into a vector with that number
 * on all three axes, so one size can stand for three. The base vector cast is tried first, and the
 * scalar fallback runs only when that cast yields null.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Expressions;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using System;

namespace IOComponents.Rhinoceros.Params
{
    public class Param_SizeVector : Param_Vector
    {
        public override Guid ComponentGuid => new Guid("DE70E513-F2DA-480B-BB87-671F0BB1E4E9");

        public override GH_Exposure Exposure => GH_Exposure.hidden | GH_Exposure.obscure;

        public Param_SizeVector()
        {
            Name = "Size Vector";
            NickName = "SVec";
            Description = "Contains a collection of three-dimensional vectors that represent three sizes";
        }

        protected override GH_Vector PreferredCast(object data)
        {
            var value = base.PreferredCast(data);
            if (value is null)
            {
                double dbl = double.NaN;
                // Goo is unwrapped to its plain value so that ints, doubles and strings held in
                // goo reach the switch below.
                if (data is IGH_Goo goo)
                    data = goo.ScriptVariable();

                switch (data)
                {
                    case int i:
                        dbl = i;
                        break;
                    case double d:
                        dbl = d;
                        break;
                    case string txt:
                        // Text is parsed as an expression, and only a numeric result is used; for
                        // example "1.5" gives the vector (1.5, 1.5, 1.5).
                        var p = GH_Convert.ParseExpression(txt, true);
                        if (p.IsNumeric)
                            dbl = p._Double;
                        break;
                }

                // NaN stands for no number found, so non-numeric text, another type, or a NaN
                // input leaves value null and the cast fails.
                if (!double.IsNaN(dbl))
                    value = new GH_Vector(new Vector3d(dbl, dbl, dbl));
            }

            return value;
        }
    }
}
