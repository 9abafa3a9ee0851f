/*
 * Rescales block instances so their transforms carry one scale on all three axes. The user picks
 * instances and a Mode kept in the command's settings: mode 0 forces a scale of one, mode 1
 * derives a single scale from the current per-axis scales. Either way each instance transform is
 * decomposed into translation, rotation and per-axis scale, rebuilt with a uniform scale, and the
 * difference is applied to the document object. Instances already meeting the target are counted
 * and left alone, and a summary is printed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.UI;
using Rhino.Input.Custom;

namespace Commands.Commands
{
    public class MakeBlockScaleUniform : Command
    {
        public override string EnglishName => LOC.COMMANDNAME("BlockResetScale");

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var rc = GetBlocks(out ObjRef[] blocks);
            if (rc != Result.Success)
                return rc;

            // Mode is read after GetBlocks, so a change made with the command option during
            // picking applies to this run.
            if (Mode == 0)
                rc = SetScaleToOne(blocks);
            else
                rc = AutoScale(blocks);
            doc.Views.Redraw();
            return rc;
        }

        /// <summary>
        /// Returns Success only when at least one instance was rescaled, otherwise Nothing.
        /// </summary>
        private Result AutoScale(ObjRef[] items)
        {
            int uniformlyScaled = 0;
            int rescaled = 0;

            foreach (ObjRef item in items)
            {
                InstanceObject iref = item.Object() as InstanceObject;
                if (iref == null)
                    continue;

                // An instance that is not uniform and cannot be rebuilt by MakeUniformlyScaled is
                // counted in neither total.
                if (iref.InstanceXform.IsUniformlyScaled())
                    uniformlyScaled++;
                else if (MakeUniformlyScaled(iref, null))
                    rescaled++;
            }

            if (uniformlyScaled == 1)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("One block already uniformly scaled and not changed", 1906));
            }
            else if (uniformlyScaled > 1)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("{0} Blocks already uniformly scaled and not changed", 1907), uniformlyScaled);
            }

            if (rescaled == 1)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("One block rescaled", 1908));
            }
            else if (rescaled > 1)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("{0} Blocks rescaled", 1909), rescaled);
            }
            else
            {
                RhinoApp.WriteLine(Localization.LocalizeString("Nothing changed", 1910));
            }

            return rescaled > 0 ? Result.Success : Result.Nothing;
        }

        private Result SetScaleToOne(ObjRef[] items)
        {
            int rescaled = 0;
            int alreadyOne = 0;
            
            foreach (ObjRef item in items)
            {
                InstanceObject iref = item.Object() as InstanceObject;
                if (iref == null)
                    continue;

                // An instance whose transform cannot be decomposed is not treated as scaled to one
                // and goes on to MakeUniformlyScaled.
                if (IsScaledToOne(iref.InstanceXform))
                    alreadyOne++;
                else if (MakeUniformlyScaled(iref, 1.0))
                    rescaled++;
            }

            if (alreadyOne == 1)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("One block already scaled to one and not changed", 1911));
            }
            else if (alreadyOne > 1)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("{0} Blocks already scaled to one and not changed", 1912), alreadyOne);
            }

            if (rescaled == 1)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("One block rescaled to one", 1913));
            }
            else if (rescaled > 1)
            {
                RhinoApp.WriteLine(Localization.LocalizeString("{0} Blocks rescaled to one", 1914), rescaled);
            }
            else
            {
                RhinoApp.WriteLine(Localization.LocalizeString("Nothing changed", 1915));
            }

            // Unlike AutoScale, this path reports Success even when nothing was rescaled.
            return Result.Success;
        }

        private Result GetBlocks(out ObjRef[] blocks)
        {
            // Set first so the out parameter holds an empty array on the cancel path.
            blocks = new ObjRef[] { };

            // Select blocks
            var go = new GetObject { GeometryFilter = ObjectType.InstanceReference };
            go.AcceptNothing(false);
            go.SetCommandPrompt(Localization.LocalizeString("Select blocks to scale", 1916));

            // AddOptionList returns the option's index, compared below to recognise a mode change;
            // Mode supplies the initially shown value.
            var modeOption = go.AddOptionList(Localization.LocalizeCommandOptionName("Mode", 1917), new[] { Localization.LocalizeCommandOptionValue("One", 1918), Localization.LocalizeCommandOptionValue("Automatic", 1919) }, Mode);

            // Picking repeats after each option change; any result other than Option or Object
            // ends the command as Cancel.
            for (; ; )
            {
                var res = go.GetMultiple(1, 0);
                if (res == GetResult.Option)
                {
                    var option = go.Option();
                    if (null != option)
                    {
                        if (option.Index == modeOption)
                            Mode = option.CurrentListOptionIndex;
                    }
                }
                else if (res == GetResult.Object)
                {
                    blocks = go.Objects();
                    return Result.Success;
                }
                else
                {
                    return Result.Cancel;
                }
            }
        }

        /// <summary>
        /// Stored in the command's persistent settings with a default of 0; writes are clamped to 0
        /// or 1, so 5 stores 1 and -2 stores 0.
        /// </summary>
        int Mode
        {
            get
            {
                return Settings.GetInteger("Mode", 0);
            }
            set
            {
                Settings.SetInteger("Mode", Math.Min(Math.Max(0, value), 1));
            }
        }

        /// <summary>
        /// A null forcedScale means derive the scale from the current axes; returns false when
        /// decomposition or inversion fails, or when the document transform returns an empty id.
        /// </summary>
        private static bool MakeUniformlyScaled(InstanceObject iref, double? forcedScale)
        {
            Transform xform = iref.InstanceXform;
            if(!xform.DecomposeAffine(out var translation, out var rotation, out var remainder, out var scaleVector))
            {
                return false;
            }

            double scale;
            if (forcedScale != null)
            {
                scale = forcedScale.GetValueOrDefault();
            }
            else
            {
                // First, try the easy case where scale is near uniform, and then fall back to a numeric search
                double s0 = Math.Abs(scaleVector.X);
                double s1 = Math.Abs(scaleVector.Y);
                double s2 = Math.Abs(scaleVector.Z);
                double sum = s0 + s1 + s2;
                // Relative part 1e-10 of the summed scales plus SqrtEpsilon as an absolute floor,
                // so tiny scales still compare sensibly.
                double similarityTol = 1e-10 * sum + Rhino.RhinoMath.SqrtEpsilon;
                // When two axes match, their value wins over the odd axis: scales 2, 2, 5 give 2,
                // while 1, 2, 4 match nowhere and give the mean 7/3, about 2.333.
                if (Math.Abs(s0 - s1) < similarityTol)
                    scale = s0; // s0 ~= s1
                else if (Math.Abs(s0 - s2) < similarityTol)
                    scale = s0; // s0 ~= s2
                else if (Math.Abs(s1 - s2) < similarityTol)
                    scale = s1; // s1 ~= s2
                else
                    scale = (s0 + s1 + s2) / 3.0; // Numeric minimization of [(a-scale)^2 + (b-scale)^2 + (c-scale)^2]
            }
            // Decomposed magnitudes were taken with Abs, so a mirrored transform, with negative
            // determinant, keeps its reflection by negating the scale; this also turns a forced 1
            // into -1.
            if (xform.Determinant < 0)
                scale = -scale;

            // Target transform: translation times rotation times uniform scale, the form the
            // instance should end up with.
            Transform correction = Transform.Translation(translation) * rotation * Transform.Scale(Point3d.Origin, scale);
            if(!xform.TryGetInverse(out Transform inverse))
            {
                return false;
            }
            // Multiplying by the inverse of the current transform gives the delta that carries the
            // existing placement onto the target, since delta times xform equals correction.
            Transform scaledXform = correction * inverse;
            // The final true replaces the original object with the transformed one rather than
            // adding a copy.
            return iref.Document.Objects.Transform(iref.Id, scaledXform, true) != Guid.Empty;
        }

        private static bool IsScaledToOne(Transform xform)
        {
            if (!xform.DecomposeAffine(out var _, out var _, out var _, out var scaleVector))
            {
                return false;
            }
            double x = Math.Abs(scaleVector.X);
            double y = Math.Abs(scaleVector.Y);
            double z = Math.Abs(scaleVector.Z);
            double tol = 1e-10 * (x + y + z) + Rhino.RhinoMath.SqrtEpsilon;
            // Each axis must lie within tolerance of one; for scales 1, 1, 1 the tolerance is
            // 3e-10 plus SqrtEpsilon.
            return (Math.Abs(x - 1.0) < tol && Math.Abs(y - 1.0) < tol && Math.Abs(z - 1.0) < tol);
        }
    }
}
