/*
 * Runs an interactive picking loop that edits an externally supplied set of patch constraints,
 * where each curve, surface edge or point carries a continuity setting. The command fails until
 * ViewModel has been assigned, and it snapshots Collection first so a cancel can restore it.
 * Before picking, it trims the selection to curves and points and re-selects existing constraints
 * so they stay highlighted. Each pass either changes the continuity used for new curves, adds or
 * removes picked objects depending on a modifier key, finishes on Enter or restores the snapshot
 * on cancel. A mouse callback is active only during the loop.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using Eto.Drawing;
using Eto.Forms;
using Microsoft.Win32;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.Runtime.Notifications;

namespace Commands.Commands.Patch
{
    [CommandStyle(Style.DoNotRepeat | Style.NotUndoable | (Style)32)]
    [Guid("438397B8-9797-4FF9-8078-09F4C1CCA71E")]
    public class PatchSelectCommand : Rhino.Commands.Command
    {
        /// <summary>
        /// Publishing the instance lets code without a reference reach this command object and set
        /// ViewModel and Collection on it.
        /// </summary>
        public PatchSelectCommand()
        {
            Instance = this;
        }

        internal static PatchSelectCommand Instance { get; private set; }

        public override string EnglishName => "PatchSelect";

        internal PatchViewModel ViewModel { get; set; }
        internal TrulyObservableOrderedSet<ObjRefContinuity> Collection { get; set; }

        /// <summary>
        /// The Command key (Keys.Application) on macOS or Control on Windows switches picking to
        /// removal; on other platforms removal mode is never entered.
        /// </summary>
        bool IsSelectionModifierDown()
        {

            if (Eto.EtoEnvironment.Platform.IsMac)
                return Keyboard.Modifiers.HasFlag(Keys.Application);
            if (Eto.EtoEnvironment.Platform.IsWindows)
                return Keyboard.Modifiers.HasFlag(Keys.Control);
            return false;
        }
        
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            if (ViewModel == null)
                return Result.Failure;

            // Capture state of existing collection so we can revert if the user cancels
            var hashSet = new HashSet<ObjRefContinuity>(Collection);

            // Deselect anything that isn't a curve, so the user doesn't have to when picking edges
            foreach (var obj in doc.Objects.GetSelectedObjects(false, false))
            {
                // Objects whose type shares no bit with Point or Curve are deselected; points and
                // curves stay selected.
                if ((obj.ObjectType & (ObjectType.Point | ObjectType.Curve)) == 0)
                    obj.Select(false, true);
            }

            // Revisit selection so Rhino's "last object" work recognizes them.
            // Surface edges don't get remembered.
            foreach (var constraint in Collection)
            {
                // Constraints on components such as brep edges are re-selected as sub-objects,
                // others as whole objects; constraints whose object no longer resolves are skipped
                // by the null-conditional call.
                if (constraint.ObjRef.GeometryComponentIndex != ComponentIndex.Unset)
                {
                    constraint.ObjRef.Object()?.SelectSubObject(constraint.ObjRef.GeometryComponentIndex, true, true);
                    continue;
                }
                
                constraint.ObjRef.Object()?.Select(true, true);
            }
            doc.Views.Redraw();

            var go = new Rhino.Input.Custom.GetObject();
            go.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Select edges, curves and points", 2876));
            go.ReferenceObjectSelect = false;
            // ReSharper disable once PossibleUnintendedBitwiseOperation
            go.GeometryFilter = ObjectType.Curve | ObjectType.Point;
            // Accepting nothing lets Enter end the loop with Success; scripts may also enter a
            // number to set continuity.
            go.AcceptNothing(true);
            if (mode == RunMode.Scripted)
                go.AcceptNumber(true, true);

            // The existing selection survives new picks and already-selected objects can be picked
            // again, which is what lets a constraint be picked for removal.
            go.DeselectAllBeforePostSelect = false;
            go.AlreadySelectedObjectSelect = true;
            
            var res = Result.Success;
            using (new MyMouseCallback())
            {

                while (true)
                {
                    go.ClearCommandOptions();
                    if (mode == RunMode.Scripted)
                    {
                        go.AddOptionEnumList(
                            Rhino.UI.Localization.LocalizeString("Continuity", 2877),
                            PatchViewModel.NextContinuity);
                    }

                    // Redraw is allowed only while waiting for input and suspended while the
                    // result is processed; it is switched back on after the loop.
                    doc.Views.RedrawEnabled = true;
                    var result = go.GetMultiple(1, -1);
                    doc.Views.RedrawEnabled = false;

                    // After the first pass, preselected objects are no longer taken as input.
                    go.EnablePreSelect(false, true);
                    if (result == GetResult.Option)
                    {
                        // Set continuity
                        PatchViewModel.NextContinuity = go.GetSelectedEnumValue<PatchContinuity>();
                    }
                    else if (result == GetResult.Number)
                    {
                        // The cast truncates toward zero, so -3 gives Internal, -0.5 and 0.9 give
                        // G0, 1.5 gives G1, and 2 or 7 give G2.
                        var number = (int)go.Number();
                        if (number < 0)
                        {
                            PatchViewModel.NextContinuity = PatchContinuity.Internal;
                        }
                        else if (number == 0)
                        {
                            PatchViewModel.NextContinuity = PatchContinuity.G0;
                        }
                        else if (number == 1)
                        {
                            PatchViewModel.NextContinuity = PatchContinuity.G1;
                        }
                        else if (number >= 2)
                        {
                            PatchViewModel.NextContinuity = PatchContinuity.G2;
                        }
                    }
                    else if (result == GetResult.Cancel)
                    {
                        // Cancelling puts back the members captured before picking and reports
                        // Cancel.
                        Collection.Clear();
                        Collection.AddRange(hashSet);
                        res = Result.Cancel;
                        break;
                    }
                    else if (result == GetResult.Nothing)
                    {
                        break;
                    }
                    else if (result == GetResult.Object)
                    {
                        if (go.ObjectCount < 1)
                            // this shouldn't happen, but in case it does, just bail
                            continue;

                        var count = go.ObjectCount;
                        var modifierDown = IsSelectionModifierDown();
                        // Without the modifier each picked object is added; with it, each is
                        // deselected and removed.
                        var addMode = !modifierDown;
                        for (int i = 0; i < count; i++)
                        {

                            var oRef = go.Object(i);
                            var rhinoObject = oRef.Object();
                            if (rhinoObject == null)
                                continue;
                            // In add mode, an object whose reference already matches any
                            // constraint in ViewModel.AllConstraints under ObjRefComparer is
                            // skipped rather than added twice.
                            if (addMode)
                            {
                                // Already exists
                                if (ViewModel.AllConstraints.Any(c => ObjRefComparer.Default.Equals(c.ObjRef, oRef)))
                                    continue;
                            }

                            if (addMode)
                            {
                                // Points are stored without continuity; curves and edges take the
                                // shared NextContinuity.
                                if (rhinoObject is PointObject)
                                {
                                    var point = oRef.Point();
                                    this.Collection.Add(ObjRefContinuity.Point(oRef));
                                }
                                else
                                {
                                    var curve = oRef.Curve();
                                    if (curve == null)
                                        continue;
                                    // A brep edge picked while continuity is Internal switches the
                                    // shared NextContinuity to G1, so this edge and later curves
                                    // in the run get G1 unless it is changed again.
                                    if (PatchViewModel.NextContinuity == PatchContinuity.Internal)
                                    {
                                        if (oRef.GeometryComponentIndex.ComponentIndexType ==
                                            ComponentIndexType.BrepEdge)
                                        {
                                            PatchViewModel.NextContinuity = PatchContinuity.G1;
                                        }
                                    }
                                    
                                    Collection.Add(ObjRefContinuity.Curve(oRef, PatchViewModel.NextContinuity));

                                }
                            }
                            else
                            {
                                var rhObj = oRef.Object();
                                // Whole objects are deselected as objects and edges as components,
                                // matching how they were re-selected before the loop.
                                if (oRef.GeometryComponentIndex == ComponentIndex.Unset)
                                {
                                    rhObj.Select(false, true);
                                }
                                else
                                {
                                    rhObj.SelectSubObject(oRef.GeometryComponentIndex, false, true);
                                }


                                // Only the first constraint matching the picked reference is
                                // removed; a pick with no match only changes the selection.
                                var constraint = Collection.FirstOrDefault(o => ObjRefComparer.Default.Equals(o.ObjRef, oRef));
                                if (constraint != null)
                                {
                                    Collection.Remove(constraint);
                                }
                            }
                        }

                        ViewModel?.Document?.Views.Redraw();
                    }
                }
            }

            // The loop exits only through break, so redraw is re-enabled before returning.
            doc.Views.RedrawEnabled = true;

            return res;
        }

        /// <summary>
        /// Enabled on construction and disabled on Dispose, so the using block limits it to the
        /// picking loop.
        /// </summary>
        class MyMouseCallback : Rhino.UI.MouseCallback, IDisposable
        {
            public MyMouseCallback()
            {
                Enabled = true;
            }

            public void Dispose()
            {
                Enabled = false;
            }

            bool CtrlWasDownOnMouseDown = false;

            protected override void OnMouseDown(Rhino.UI.MouseCallbackEventArgs e)
            {
                // The Control state is sampled at mouse-down, and a double-click that started with
                // Control held is cancelled; this checks Control on every platform.
                CtrlWasDownOnMouseDown = Keyboard.Modifiers.HasFlag(Keys.Control);
                base.OnMouseDown(e);
            }

            protected override void OnMouseDoubleClick(Rhino.UI.MouseCallbackEventArgs e)
            {
                if (CtrlWasDownOnMouseDown)
                {
                    e.Cancel = true;
                }

                base.OnMouseDoubleClick(e);
            }
        }
    }
}
