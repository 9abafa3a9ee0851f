/*
 * Adds a radius 1 half circle to the document and computes its length by integrating the
 * first-derivative length over the curve domain. The result and error estimate are printed next to
 * the expected π.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestOnIntegrate : Command
  {
    public override string EnglishName => "TestOnIntegrate";

    static double CurveLengthIntegrand(object context, int limitDirection, double t)
    {
      var curve = context as Curve;
      // Returns NaN if the context is not a curve.
      if (curve ==null)
        return double.NaN;
      // limitDirection is cast straight to CurveEvaluationSide so the integrator can ask for
      // one-sided derivatives.
      var evaluationSide = (CurveEvaluationSide)limitDirection;
      var cDirection = curve.DerivativeAt(t, 1, evaluationSide);
      // Element 0 of DerivativeAt is the point and element 1 the first derivative; its length is
      // the speed, which integrates to arc length.
      return cDirection[1].Length;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Curve circle = new Arc(Plane.WorldXY, 1, Math.PI).ToNurbsCurve();
      doc.Objects.Add(circle);

      double absError;
      var result = RhinoMath.Integrate(CurveLengthIntegrand, circle, circle.Domain, doc.ModelRelativeTolerance, doc.ModelAbsoluteTolerance, out absError);
      RhinoApp.WriteLine($"Length = {result} {absError} (expected pi = {Math.PI})");
      doc.Views.Redraw();

      return Result.Success;
    }
  }
}
