/*
 * Builds four catenary curves between the same two endpoints, each from a different constraint: a
 * point the curve passes through, a total length, a parameter value and an apex. Each result curve
 * and its reported apex point are added to the document, and the apex, parameter, length and
 * maximum deflection are printed. Every call overwrites the same out variables, so each printed
 * line reflects only the call just before it.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;

namespace Rhino.Commands
{
    [CommandStyle(Style.Scriptable)]
    public class TestCatenary : Command
    {
        public override string EnglishName => "testCatenary";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            Point3d apex;
            double param;
            double length;
            double maxDeflection;
            var start = new Point3d(0, 10, 0);
            var end = new Point3d(10, 10, 0);
            // The vertical vector points along negative Y, the axis on which the through point and
            // apex below are offset from the endpoints.
            var vertical = new Vector3d(0, -1, 0);
            var useEqualLengths = true;
            var stencilDivisionCount = 20;
            // The through point (5, 8, 0) sits midway along the 10-unit chord, 2 units below the
            // endpoints.
            var curve = Curve.CreateCatenaryCurveThroughPoint(start, end, vertical, new Point3d(5, 8, 0), useEqualLengths, stencilDivisionCount, out apex,
                out param, out length, out maxDeflection);
            if (curve == null) return Result.Failure;
            doc.Objects.AddCurve(curve);

            doc.Objects.AddPoint(apex);
            RhinoApp.WriteLine($"Apex at {apex}, param {param}, length {length}, max deflection {maxDeflection}");

            // Requests a length of 15, longer than the 10-unit straight distance between the
            // endpoints.
            curve = Curve.CreateCatenaryCurveFromLength(start, end, vertical, 15, useEqualLengths, stencilDivisionCount, out apex,
                out param, out length, out maxDeflection);
            // A null return here or further down ends the command with Failure, but curves and
            // points added by earlier calls stay in the document.
            if (curve == null) return Result.Failure;
            doc.Objects.AddCurve(curve);
            doc.Objects.AddPoint(apex);
            RhinoApp.WriteLine($"Apex at {apex}, param {param}, length {length}, max deflection {maxDeflection}");

            curve = Curve.CreateCatenaryCurveFromParameter(start, end, vertical, 2.5, useEqualLengths, stencilDivisionCount, out apex,
                out param, out length, out maxDeflection);
            if (curve == null) return Result.Failure;
            doc.Objects.AddCurve(curve);
            doc.Objects.AddPoint(apex);
            RhinoApp.WriteLine($"Apex at {apex}, param {param}, length {length}, max deflection {maxDeflection}");

            // The apex is given midway between the endpoints, 10 units below them.
            curve = Curve.CreateCatenaryCurveFromApex(start, end, vertical, new Point3d(5, 0, 0), useEqualLengths, stencilDivisionCount, out apex,
                out param, out length, out maxDeflection);
            if (curve == null) return Result.Failure;
            doc.Objects.AddCurve(curve);
            doc.Objects.AddPoint(apex);
            RhinoApp.WriteLine($"Apex at {apex}, param {param}, length {length}, max deflection {maxDeflection}");

            return Result.Success;
        }
    }
}
