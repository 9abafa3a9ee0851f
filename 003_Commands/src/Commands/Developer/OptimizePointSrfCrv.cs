/*
 * Fits a circle of fixed radius that touches a picked surface and passes through a picked curve,
 * repeating the fit at 41 evenly spaced curve stations and adding each fitted point and circle to
 * the document. SrfCrvOptimizeContext holds the surface, the curve, the plane normal to the curve
 * at the current station, the radius and a call counter. RunCommand resets that context for each
 * station and passes it to RhinoMath.Minimize, which calls SrfCrvCircleFit for the loss and
 * gradient. The sweep starts from a seed estimated near the curve midpoint and walks toward the
 * curve end. It then restarts from the same seed and walks back to the start, each station seeded
 * from the previous solution shifted by a first-order prediction. OptimizeContext is a separate
 * holder for two faces, a plane and a radius.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;

namespace Commands.Commands.Developer
{
    /// <summary>
    /// Mutable state shared by the command and the objective: Plane and Radius define the current
    /// target, and Iterations counts objective calls since the last Reset.
    /// </summary>
    internal class SrfCrvOptimizeContext
    {
        public readonly Surface Surface;
        public readonly Curve Curve;

        /// <summary>
        /// Plane through the curve point with the curve tangent as its normal; its origin is the
        /// point the circle must pass through, and its Z axis drives the coplanar penalty.
        /// </summary>
        public Plane Plane;
        public double Radius;
        public int Iterations;

        public SrfCrvOptimizeContext(Surface surface, Curve curve, double t, double radius)
        {
            Surface = surface;
            Curve = curve;
            Reset(t, radius);
        }

        /// <summary>
        /// Moves the target to curve parameter t and sets the radius, zeroing the counter so
        /// Iterations reports calls for this station only.
        /// </summary>
        public void Reset(double t, double r)
        {
            Iterations = 0;
            Radius = r;

            Point3d pt = Curve.PointAt(t);
            Vector3d tan = Curve.TangentAt(t);

            Plane = new Plane(pt, tan);
        }
    }
    
    /// <summary>
    /// Holds two faces plus a plane and radius; Reset replaces only the plane and radius, and this
    /// class itself never changes Iterations.
    /// </summary>
    internal class OptimizeContext
    {
        public readonly BrepFace Face0;
        public readonly BrepFace Face1;

        public Plane Plane;
        public double Radius;
        public int Iterations;

        public OptimizeContext(BrepFace f0, BrepFace f1)
        {
            Face0 = f0;
            Face1 = f1;
        }

        public void Reset(Plane p, double r)
        {
            Plane = p;
            Radius = r;
        }
    }
    
    [System.Runtime.InteropServices.Guid("08AAE22D-B4C5-4B41-9AAE-97F8D4F11152")]
    [CommandStyle(Style.ScriptRunner)]
    public class TestFilletSrfCrvIntersect : Command
    {
        public override string EnglishName => "testFilletSrfCrvIntersect";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            {
                    Result res = RhinoGet.GetOneObject("Select surface near curve", false,
                                                       ObjectType.Surface, out var srfRes);
                if (res != Result.Success)
                    return res;

                res = RhinoGet.GetOneObject("Select curve", false, ObjectType.Curve, out var cvRes);
                if (res != Result.Success)
                    return res;
            
                Surface srf = srfRes.Surface();
                Curve cv = cvRes.Curve();

                // The radius of 10 is what estimateSeed uses, because it reads ctx.Radius before
                // the loops reset it to 5.
                var ctx = new SrfCrvOptimizeContext(srf, cv, cv.Domain.Mid, 10.0);
                Point3d mid = ctx.Plane.Origin;
                // Gives the u,v of the surface point closest to the curve midpoint; Evaluate then
                // yields that point P, which estimateSeed uses as its base.
                srf.ClosestPoint(mid, out double u, out double v);
                if (!srf.Evaluate(u, v, 1, out Point3d P, out Vector3d[] der))
                    return Result.Cancel;

                estimateSeed(u, v, out var seed);
                // Copies the starting seed so the backward pass can restart from it after the
                // forward pass has replaced seed.
                double[] seed0 = new[] {seed[0], seed[1]};

                Interval[] bounds =
                    {srf.Domain(0), srf.Domain(1)};
                // Widens each parameter range by a tenth of its length, so the minimizer can
                // search a little past the surface domain edges.
                bounds[0].Expand(bounds[0].Length / 10);
                bounds[1].Expand(bounds[1].Length / 10);

                // Builds 41 normalized stations from 0 to 1 in steps of 0.025; index 20 is the
                // curve midpoint (0.5).
                double[] ts = new double[41];
                for (int i = 0; i < 41; i++)
                    ts[i] = i / 40.0;

                double[] soln = new double[2];
                Point3d lastOrigin = Point3d.Unset;
                Vector3d[] lastUV = null;
                // The forward pass covers stations 21 to 40; station 20 is done first by the
                // backward pass.
                for (int i = 21; i < 41; i++)
                {
                    double us = ts[i];
                    // Maps the normalized station to a curve parameter, e.g. 0.525 on a domain of
                    // 0..10 gives 5.25.
                    double ut = cv.Domain.ParameterAt(us);
                    ctx.Reset(ut, 5.0);
                    
                    // From the second station on, the move of the plane origin is split along the
                    // last u and v derivative vectors and added to the previous solution, a
                    // first-order guess at the new touch point; the guessed point and its offset
                    // line are added for display.
                    if (lastUV != null)
                    {
                        Vector3d xyd = ctx.Plane.Origin - lastOrigin;
                        Point3d ptest = srf.PointAt(seed[0], seed[1]);

                        Vector3d.Decompose(xyd, lastUV[0], lastUV[1], out double du, out double dv);
                        seed[0] += du;
                        seed[1] += dv;
                        Point3d consider = srf.PointAt(seed[0], seed[1]);

                        doc.Objects.AddPoint(consider, new ObjectAttributes { Name = "new-seed" });
                        doc.Objects.AddLine(ptest, consider, new ObjectAttributes { Name = "new-seed-offset" });
                    }

                    lastOrigin = ctx.Plane.Origin;
                    // Minimizes the loss over (u,v) inside the widened bounds, starting at seed;
                    // soln1 holds the result and conv1 reports convergence.
                    double res1 = RhinoMath.Minimize(SrfCrvCircleFit, ctx, bounds,
                                                     seed, 0, 0,
                                                     1e-6, 1e-16,
                                                     100, out double[] soln1, out bool conv1);

                    // Re-evaluates at the solution so that soln receives the gradient there, which
                    // the messages below print; this call also adds one to Iterations.
                    SrfCrvCircleFit(ctx, soln1, soln);
                    // Three outcomes are reported: not converged, converged with a loss above
                    // 0.001, or converged with a small loss.
                    if (!conv1)
                    {
                        RhinoApp.WriteLine($"{i}: Not converged in {ctx.Iterations} iterations: {res1} {soln[0]},{soln[1]}");
                    }
                    else if (res1 > 0.001)
                    {
                        RhinoApp.WriteLine($"Converged with non-negligent loss function: {res1} {soln[0]},{soln[1]}");
                    }
                    else
                    {
                        RhinoApp.WriteLine("Converged. all good");
                    }

                    // lastUV receives the first derivatives at the solution, which the next
                    // station uses for its seed prediction.
                    srf.Evaluate(soln1[0], soln1[1], 1, out Point3d fit, out lastUV);
                    doc.Objects.AddPoint(fit);
                    Vector3d normal = srf.NormalAt(soln1[0], soln1[1]);
                    // The centre sits Radius along the surface normal from the touch point, so the
                    // circle touches the surface at fit; its plane contains the normal direction
                    // and the direction from the curve point to fit.
                    Point3d p1 = fit + ctx.Radius * normal;
                    Vector3d u1 = fit - p1, u2 = fit - ctx.Plane.Origin;
                    u1.Unitize(); u2.Unitize();
                    Plane plane = new Plane(p1, Vector3d.CrossProduct(u1, u2));
                    Circle circle = new Circle(plane, ctx.Radius);
                    doc.Objects.AddCircle(circle);

                    // The next station starts from this solution; the prediction step then edits
                    // this same array in place.
                    seed = soln1;
                }
                
                // Backwards
                seed = seed0;
                // Clearing lastUV skips the prediction on the first backward station, so station
                // 20 starts from seed0 unchanged.
                lastUV = null;
                // The backward pass runs from station 20 (the midpoint) down to 0, using the same
                // steps as the forward pass.
                for (int i = 20; i >= 0; i--)
                {
                    double us = ts[i];
                    double ut = cv.Domain.ParameterAt(us);

                    ctx.Reset(ut, 5.0);
                    if (lastUV != null)
                    {
                        Vector3d xyd = ctx.Plane.Origin - lastOrigin;
                        Point3d ptest = srf.PointAt(seed[0], seed[1]);

                        Vector3d.Decompose(xyd, lastUV[0], lastUV[1], out double du, out double dv);
                        seed[0] += du;
                        seed[1] += dv;
                        Point3d consider = srf.PointAt(seed[0], seed[1]);

                        doc.Objects.AddPoint(consider, new ObjectAttributes { Name = "new-seed" });
                        doc.Objects.AddLine(ptest, consider, new ObjectAttributes { Name = "new-seed-offset" });
                    }

                    lastOrigin = ctx.Plane.Origin;
                    double res1 = RhinoMath.Minimize(SrfCrvCircleFit, ctx, bounds,
                                                     seed, 0, 0,
                                                     1e-6, 1e-16,
                                                     100, out double[] soln1, out bool conv1);

                    SrfCrvCircleFit(ctx, soln1, soln);
                    if (!conv1)
                    {
                        RhinoApp.WriteLine($"{i}: Not converged in {ctx.Iterations} iterations: {res1} {soln[0]},{soln[1]}");
                    }
                    else if (res1 > 0.001)
                    {
                        RhinoApp.WriteLine($"Converged with non-negligent loss function: {res1} {soln[0]},{soln[1]}");
                    }
                    else
                    {
                        RhinoApp.WriteLine("Converged. all good");
                    }

                    srf.Evaluate(soln1[0], soln1[1], 1, out Point3d fit, out lastUV);
                    doc.Objects.AddPoint(fit);
                    doc.Objects.AddPoint(fit);
                    Vector3d normal = srf.NormalAt(soln1[0], soln1[1]);
                    Point3d p1 = fit + ctx.Radius * normal;
                    Vector3d u1 = fit - p1, u2 = fit - ctx.Plane.Origin;
                    u1.Unitize(); u2.Unitize();
                    Plane plane = new Plane(p1, Vector3d.CrossProduct(u1, u2));
                    Circle circle = new Circle(plane, ctx.Radius);
                    doc.Objects.AddCircle(circle);

                    seed = soln1;
                }
                
                return Result.Success;

                // Tests two candidate touch points: P, and P moved 2r along an axis perpendicular
                // to both the curve tangent and the P-to-mid direction. For each, it takes the
                // signed gap, meaning the distance from mid to a centre r along that direction
                // minus r. It then interpolates linearly to a zero gap: gaps of -4 and 6 give
                // zeroval 0.4, so the estimate is P moved 0.8r along the axis, and the surface
                // point closest to it becomes the seed.
                void estimateSeed(double u, double v, out double[] seed)
                {
                    Vector3d y = mid - P;
                    y.Unitize();
                    Vector3d axis = Vector3d.CrossProduct(y, ctx.Plane.Normal);
                    axis.Unitize();

                    Point3d p1 = P;
                    Point3d p2 = P + 2*ctx.Radius*axis;
                    
                    double dist1test = mid.DistanceTo(p1 + ctx.Radius * y) - ctx.Radius;
                    double dist2test = mid.DistanceTo(p2 + ctx.Radius * y) - ctx.Radius;
                    double zeroval = (0 - dist1test) / (dist2test - dist1test);
                    Point3d estimate = P + zeroval * 2*ctx.Radius* axis;

                    // The incoming u and v are overwritten here; only the projected values reach
                    // the seed.
                    srf.ClosestPoint(estimate, out u, out v);
                    seed = new[] {u, v};
                }
            }
        }
        
        /// <summary>
        /// Computes the loss and gradient at surface parameters t = (u,v). It returns NaN when the
        /// context has the wrong type or when the surface, normal or normal partials cannot be
        /// evaluated. Otherwise it fills grad and returns the sum of two squared terms.
        /// </summary>
        private double SrfCrvCircleFit(object context, double[] t, double[] grad)
        {
            if (!(context is SrfCrvOptimizeContext ctx))
                return double.NaN;

            // Counts every call, including calls whose evaluation fails below.
            ctx.Iterations++;
            Point3d origin = ctx.Plane.Origin;

            if (!ctx.Surface.Evaluate(t[0], t[1], 2, out Point3d S, out Vector3d[] der))
                return double.NaN;
            
            var Skv = der[0];
            var Skd = der[1];
            var Skuu = der[2];
            var Skdd = der[3];
            var Skuv = der[4];

            // N and its u and v partials n1 and n2 are needed because the circle centre is S + aN,
            // which moves with both S and N.
            if (!RhinoMath.EvaluateNormal(
                    0, Skv, Skd, Skuu, Skdd, Skuv,
                    out Vector3d N))
                return double.NaN;

            if (!RhinoMath.EvaluateNormalPartials(
                    Skv, Skd, Skuu, Skdd, Skuv,
                    out Vector3d n1, out Vector3d n2))
                return double.NaN;


            double a = ctx.Radius;

            // f runs from the circle centre to the target point, and fPolar is zero exactly when
            // that point lies at distance a from the centre, e.g. |f| = 6 with a = 5 gives (36 -
            // 25)^2 = 121.
            Vector3d f = origin - S - a * N;
            double fPolar = Math.Pow(f * f - a * a, 2.0);

            // The centre moves by Skv + a·n1 per unit u, so the derivative is 2(f·f -
            // a²)·2f·(-(Skv + a·n1)), written here with the sign folded into (a² - f·f); the v
            // term is the same with Skd and n2.
            double fgu = 4 * ((a * n1 + Skv) * f) * (a * a - f * f);
            double fgv = 4 * ((a * n2 + Skd) * f) * (a * a - f * f);

            // Signed distance of the surface point from the curve's normal plane; squaring it
            // pulls the touch point into that plane, and its derivatives are 2·d·(Skv·Z) and
            // 2·d·(Skd·Z).
            double coplanar = (S - ctx.Plane.Origin) * ctx.Plane.ZAxis;
            double cogu = 2 * coplanar * Skv * ctx.Plane.Normal;
            double cogv = 2 * coplanar * Skd * ctx.Plane.Normal;
            coplanar *= coplanar;

            grad[0] = fgu + cogu;
            grad[1] = fgv + cogv;
            return fPolar + coplanar;
        }
    }
}
