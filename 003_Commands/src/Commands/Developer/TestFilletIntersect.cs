using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using System;
using System.Diagnostics;
using System.Linq;

namespace Commands.Commands.Developer
{
  [System.Runtime.InteropServices.Guid("00648628-7625-4404-9CD4-FE5E113873F0")]
  [CommandStyle(Style.Hidden)]
  public class TestFilletIntersect : Command
  {
    public override string EnglishName => "testFilletIntersect";

    /// <summary>
    /// Objective minimized by RhinoMath.Minimize over t = (u0, v0, u1, v1), a point on each face;
    /// grad receives the partial derivative for each of the four parameters.
    /// </summary>
    double RollingBall(object context, double[] t, double[] grad)
    {
      // this function is minimized to roll a ball with radius
      // around the surface intersection curve
      OptimizeContext ctx = context as OptimizeContext;
      if (ctx == null)
      {
        // NaN is returned when the context is not an OptimizeContext, so no value can be computed.
        return double.NaN;
      }

      ctx.Iterations++;
      // this surface start at some tangent point (set by the optimization
      // algorithm) and roll through the uv space of the two surfaces.
      // ((u0,v0), (u1,v1)) are params in face0 and face1.
      // x - surface point
      // d - partial derivatives
      // n - normal vector

      // get the surface point, partials 
      ctx.Face0.Evaluate(t[0], t[1], 2, out var x0, out var d0);
      ctx.Face1.Evaluate(t[2], t[3], 2, out var x1, out var d1);

      // get the normal vector
      Rhino.RhinoMath.EvaluateNormal(0, d0[0], d0[1], d0[2], d0[3], d0[4], out var n0);
      Rhino.RhinoMath.EvaluateNormal(0, d1[0], d1[1], d1[2], d1[3], d1[4], out var n1);

      // get the normal vector partials
      Rhino.RhinoMath.EvaluateNormalPartials(d0[0], d0[1], d0[2], d0[3], d0[4], out var nu0, out var nv0);
      Rhino.RhinoMath.EvaluateNormalPartials(d1[0], d1[1], d1[2], d1[3], d1[4], out var nu1, out var nv1);

      // determine ball direction at the surface point
      var n01 = n0 * (x0 - x1);
      var n10 = n1 * (x1 - x0);

      // Sign returns zero when the points coincide or the offset is perpendicular to the normal,
      // and then the point is not offset at all.
      var r0 = -System.Math.Sign(n01);
      var r1 = -System.Math.Sign(n10);

      // move the points by the radius in (r0, r1) direction.
      x0 += r0 * n0 * ctx.Radius;
      x1 += r1 * n1 * ctx.Radius;

      // Because the above changes to the points affected by the normals, 
      // the derivatives of the surfaces NEED to change as well

      // Change the derivatives by the multiple of the magnitude of the normal 
      d0[0] += r0 * ctx.Radius * nu0;
      d0[1] += r0 * ctx.Radius * nv0;
      d1[0] += r1 * ctx.Radius * nu1;
      d1[1] += r1 * ctx.Radius * nv1;

      var xdelta = x1 - x0;
      // Signed distances of both offset centres from the plane through the edge point, normal to
      // the edge tangent, which keep the ball in that cross section.
      var det0 = (x0 - ctx.Plane.Origin) * ctx.Plane.ZAxis;
      var det1 = (x1 - ctx.Plane.Origin) * ctx.Plane.ZAxis;

      // Zero exactly when both offset centres coincide and lie in the cross-section plane, which
      // is a ball of radius R touching both faces there.
      var fx = xdelta * xdelta + det0 * det0 + det1 * det1;

      // Each entry is half the true derivative of fx, so it points the same way but with half the
      // length.
      grad[0] = (x0 - x1) * d0[0] + det0 * (d0[0] * ctx.Plane.Normal);
      grad[1] = (x0 - x1) * d0[1] + det0 * (d0[1] * ctx.Plane.Normal);
      grad[2] = (x1 - x0) * d1[0] + det1 * (d1[0] * ctx.Plane.Normal);
      grad[3] = (x1 - x0) * d1[1] + det1 * (d1[1] * ctx.Plane.Normal);

      return fx;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var rc = RhinoGet.GetOneObject("Select edge", false, ObjectType.Curve, out var objref);
      if (rc != Result.Success)
        return rc;

      var be = objref.Edge();
      if (be == null)
        return Result.Failure;

      var go = new GetOption();
      go.AcceptNothing(true);
      double r = 1;
      while (true)
      {
        go.ClearCommandOptions();
        // The lower limit keeps the radius above zero tolerance.
        var oNum = new OptionDouble(r, true, RhinoMath.ZeroTolerance);
        go.AddOptionDouble("Radius", ref oNum);
        var get_rc = go.Get();
        if (get_rc == GetResult.Cancel)
          return Result.Cancel;

        if (get_rc == GetResult.Option)
        {
          r = go.Option().CurrentNumericValue;
          continue;
        }
        // Enter with no option accepts the current radius; other results loop back to the prompt.
        if (get_rc == GetResult.Nothing)
          break;
      }

      Curve intersection_curve = IntersectBrepEdge(doc, be, r);

      if (intersection_curve != null && intersection_curve.IsValid)
        doc.Objects.AddCurve(intersection_curve);

      doc.Views.Redraw();
      return Result.Success;
    }

    Rhino.Geometry.Curve IntersectBrepEdge(RhinoDoc doc, Rhino.Geometry.BrepEdge be, double r)
    {
      int[] fc = be.AdjacentFaces();
      // A ball can only roll between two faces, so naked and non-manifold edges are skipped.
      if (fc.Length != 2)
        return null;

      var f0 = be.Brep.Faces[fc[0]];
      var f1 = be.Brep.Faces[fc[1]];

      var ctx = new OptimizeContext(f0, f1);
      var ts = new double[101];

      // subdivide the edge to find "start" points
      for (int i = 0; i < 101; i++)
      {
        // Gives 101 normalized stations from 0 to 1 in steps of 0.01, for example ts[50] = 0.5,
        // the edge middle.
        ts[i] = i / 100.0;
      }

      var sw = Stopwatch.StartNew();
      double[] out_t = null;
      double[] pt_t = null;
      var rc0 = new Rhino.Geometry.Point3d[ts.Length];
      var rc1 = new Rhino.Geometry.Point3d[ts.Length];

      var imp_domain = new Interval[] // important to make rolling ball parameters fall on the surface domains
      {
                new Interval(f0.Domain(0)),
                new Interval(f0.Domain(1)),
                new Interval(f1.Domain(0)),
                new Interval(f1.Domain(1))
      };

      for (int i = 0; i < 4; i++)
        imp_domain[i].Expand(imp_domain[i].Length * 0.2); // expand the surface domains to avoid constraint warning when adding points

      var crvDomain = be.Domain;

      if (!be.IsClosed)
        crvDomain.Expand(crvDomain.Length * 0.1); // solve the problem using a domain extension of the edge domain

      // walk from the middle of the edge towards its start
      for (int i = 50; i >= 0; i--)
      {
        var param = ts[i];
        var edgeParameter = crvDomain.ParameterAt(param);

        var point = be.PointAt(edgeParameter);
        var vEdgeT = be.TangentAt(edgeParameter);

        ctx.Reset(new Plane(point, vEdgeT), r);

        // Only the first station, the middle, is seeded by intersecting the ball circle with both
        // faces; later stations start from the previous solution.
        if (out_t == null)
        {
          // intersect the ball circle with both faces to find the starting parameters
          var circle = new Circle(ctx.Plane, r);
          var nurbsCircle = circle.ToNurbsCurve();

          var events_f0 = Rhino.Geometry.Intersect.Intersection.CurveSurface(nurbsCircle, f0, doc.ModelAbsoluteTolerance, RhinoMath.ZeroTolerance);
          var events_f1 = Rhino.Geometry.Intersect.Intersection.CurveSurface(nurbsCircle, f1, doc.ModelAbsoluteTolerance, RhinoMath.ZeroTolerance);

          if (events_f0 == null || events_f0.Count == 0 || events_f1 == null || events_f1.Count == 0)
            return null;

          // Uses the first intersection event of each face.
          events_f0[0].SurfacePointParameter(out var u0, out var v0);
          events_f1[0].SurfacePointParameter(out var u1, out var v1);

          out_t = new double[] { u0, v0, u1, v1 };
          // pt_t keeps a copy of the middle seed so the second walk starts from there instead of
          // the start-side result.
          pt_t = new double[] { u0, v0, u1, v1 };
        }

        RhinoMath.Minimize(
            new Func<object, double[], double[], double>(RollingBall), // function to minimize
            ctx,    // data structure passed to function
            imp_domain,     // Lowerbounds and UpperBounds denoting constraints for parameter values
            out_t, // starting position
            RhinoMath.Epsilon, // xWithin - first convergence criterion, must be > 0.
            RhinoMath.Epsilon, // fWithin - second convergence criterion, must be >= 0.
            1e-8, // as a third convergence criterion, an alternative to prerequisites 1 and 2
            RhinoMath.Epsilon, // terminating criterion for the length of the gradient vector
            100,    // Max iteration number
            out var sp, // returns: position where the function is at its minimum
            out var converged);  // true if the minimization converged

        if (converged)
        {
          var n0 = f0.NormalAt(sp[0], sp[1]);
          var n1 = f1.NormalAt(sp[2], sp[3]);
          var c0 = f0.PointAt(sp[0], sp[1]);
          var c1 = f1.PointAt(sp[2], sp[3]);

          rc0[i] = c0;
          rc1[i] = c1;

          var p0 = new Rhino.Geometry.Plane(rc0[i] - r * n0, ctx.Plane.Normal);
          // Both circles are centred on face0's contact point offset by the radius along its
          // normal; face1's normal is not used.
          var p1 = new Rhino.Geometry.Plane(rc0[i] + r * n0, ctx.Plane.Normal);

          doc.Objects.AddCircle(new Rhino.Geometry.Circle(p0, r));
          doc.Objects.AddCircle(new Rhino.Geometry.Circle(p1, r));
        }

        // Reused even when not converged, so a failed station seeds the next one.
        out_t = sp;
      }

      // walk from the middle of the edge towards its end, starting again from the first solution
      out_t = pt_t;
      // Stations that never converge keep a default point at the origin in rc0 and rc1.
      for (int i = 51; i < 101; i++)
      {
        var param = ts[i];
        var edgeParameter = crvDomain.ParameterAt(param);

        var point = be.PointAt(edgeParameter);
        var vEdgeT = be.TangentAt(edgeParameter);

        ctx.Reset(new Plane(point, vEdgeT), r);

        RhinoMath.Minimize(
            new Func<object, double[], double[], double>(RollingBall), // function to minimize
            ctx,    // data structure passed to function
            imp_domain,     // Lowerbounds and UpperBounds denoting constraints for parameter values
            out_t, // starting position
            RhinoMath.Epsilon, // xWithin - first convergence criterion, must be > 0.
            RhinoMath.Epsilon, // fWithin - second convergence criterion, must be >= 0.
            1e-8, // as a third convergence criterion, an alternative to prerequisites 1 and 2
            RhinoMath.Epsilon, // terminating criterion for the length of the gradient vector
            100,    // Max iteration number
            out var sp, // returns: position where the function is at its minimum
            out var converged);  // true if the minimization converged

        if (converged)
        {
          var n0 = f0.NormalAt(sp[0], sp[1]);
          var n1 = f1.NormalAt(sp[2], sp[3]);
          var c0 = f0.PointAt(sp[0], sp[1]);
          var c1 = f1.PointAt(sp[2], sp[3]);


          rc0[i] = c0;
          rc1[i] = c1;

          var p0 = new Rhino.Geometry.Plane(rc0[i] - r * n0, ctx.Plane.Normal);
          var p1 = new Rhino.Geometry.Plane(rc0[i] + r * n0, ctx.Plane.Normal);

          doc.Objects.AddCircle(new Rhino.Geometry.Circle(p0, r));
          doc.Objects.AddCircle(new Rhino.Geometry.Circle(p1, r));
        }

        out_t = sp;
      }


      // The count always equals 202 and includes stations that did not converge, so iter/pt
      // averages over all of them.
      RhinoApp.WriteLine($"{rc0.Length + rc1.Length} points found {sw.ElapsedMilliseconds} ms. " +
        $"using {ctx.Iterations} iterations ({(double)ctx.Iterations / (rc0.Length + rc1.Length)} iter/pt");

      sw.Stop();

      doc.Objects.AddPoints(rc0);
      doc.Objects.AddPoints(rc1);

      doc.Objects.AddPolyline(rc0);
      doc.Objects.AddPolyline(rc1);

      // Always null, so RunCommand never adds an intersection curve.
      return null;
    }
  }
}
