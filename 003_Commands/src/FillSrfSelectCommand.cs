/*
 * Runs an interactive pick loop that edits a list of curve and point constraints for the fill
 * patch. Before running, the caller must set ViewModel, Collection and Prompt. The existing
 * constraints are selected first. Each pass then lets the user add picks, remove them while
 * holding the selection modifier, set the continuity for later curves by typing a number or using
 * the scripted option, finish with Enter, or cancel. Cancel restores the list as it stood on
 * entry. A mouse callback cancels double-clicks that began with Ctrl held.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.Runtime.Notifications;
using Rhino.UI;

[CommandStyle(Style.Hidden | Style.DoNotRepeat | Style.NotUndoable)]
public class FillSrfSelectCommand : Rhino.Commands.Command
{
    public FillSrfSelectCommand()
    {
        Instance = this;
    }

    internal static FillSrfSelectCommand Instance { get; private set; }

    public override string EnglishName => "FillSrfSelect";

    internal FillSrfViewModel? ViewModel { get; set; }
    internal TrulyObservableOrderedSet<FillSrfViewModel.ObjRefContinuity> Collection { get; set; }
    internal string Prompt { get; set; }

    /// <summary>
    /// The modifier is Keys.Application on macOS and Control on Windows. On any other platform it
    /// returns false, so every pick adds.
    /// </summary>
    private bool IsSelectionModifierDown()
    {
        // On all platform "Ctrl" should normally be used for modification of selection
        if (Eto.EtoEnvironment.Platform.IsMac)
            return (Keyboard.Modifiers & Keys.Application) == Keys.Application;

        else if (Eto.EtoEnvironment.Platform.IsWindows)
            return (Keyboard.Modifiers & Keys.Control) == Keys.Control;

        else return false;
    }

    /// <summary>
    /// Enabled for the lifetime of one selection loop through a using block, and disabled on
    /// Dispose.
    /// </summary>
    class MyMouseCallback : MouseCallback, IDisposable
    {
        // We need this because OnMouseDoubleClick doesn't have a reliable keybord state
        // - We check state in OnMouseDown and save.
        // - If doubbleclick happens fast then set this to indicate state in
        bool CtrlWasDownOnMouseDown = false;

        public MyMouseCallback()
        {
            Enabled = true;
        }

        public void Dispose()
        {
            Enabled = false;
        }

        protected override void OnMouseDown(MouseCallbackEventArgs e)
        {
            // The modifier state is captured at mouse-down because the double-click event can't be
            // relied on to report it.
            CtrlWasDownOnMouseDown = (Eto.Forms.Keyboard.Modifiers & Eto.Forms.Keys.Control) == Eto.Forms.Keys.Control;
            base.OnMouseDown(e);
        }

        protected override void OnMouseDoubleClick(MouseCallbackEventArgs e)
        {
            if (CtrlWasDownOnMouseDown)
            {
                // When double clicking with Ctrl-key that selects 2 of the same items 
                //  1) Disable double click behavior
                e.Cancel = true;
            }
            base.OnMouseDoubleClick(e);
        }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
        if (ViewModel == null)
            return Result.Failure;

        // A snapshot of the constraints at entry, used on Cancel to tell the newly added items
        // apart and to put the list back.
        var initial = new HashSet<FillSrfViewModel.ObjRefContinuity>(Collection);

        foreach (var item in Collection)
        {
            // Constraints that point at a component, such as a brep edge, select only that
            // sub-object. The rest select the whole object, so the getter starts with the current
            // set shown as selected.
            if (item.ObjRef.GeometryComponentIndex != ComponentIndex.Unset)
            {
                item.ObjRef.Object().SelectSubObject(item.ObjRef.GeometryComponentIndex, true, true);
            }
            else
            {
                item.ObjRef.Object().Select(true, true);
            }
        }
        doc.Views.Redraw();

        var go = new GetObject();
        go.SetCommandPrompt(Prompt);
        // Reference objects can't be picked. Only curves (edges included) and points pass the
        // filter.
        go.ReferenceObjectSelect = false;
        go.GeometryFilter = ObjectType.Curve | ObjectType.Point;
        // The getter's own highlighting is off because the loop highlights and unhighlights
        // constraints by hand.
        go.EnableHighlight(false);

        // Enter returns Nothing, which finishes the loop. Typed numbers, zero included, set the
        // continuity.
        go.AcceptNothing(true);
        go.AcceptNumber(true, true);

        // Keeps the existing selection when new objects are picked, and lets already-selected
        // objects be picked again, which is how the remove gesture reaches them.
        go.DeselectAllBeforePostSelect = false;
        go.AlreadySelectedObjectSelect = true;

        var result = Result.Success;
        using (new MyMouseCallback()) // Needed to prevent unexpected object deselect due to ctrl + double clcik
        {
            while (true)
            {
                // Options are cleared and re-added on every pass. The continuity option only
                // appears when scripted, and shows G1 by default.
                go.ClearCommandOptions();
                if (mode == RunMode.Scripted)
                {
                    go.AddOptionEnumList(LOC.STR("Continuity"), FillSrfContinuity.G1);
                }

                // Redraw is allowed only while waiting for input, so the changes one pick causes
                // appear as a single redraw. After the first pass, pre-selection is off, so later
                // passes wait for new picks.
                doc.Views.RedrawEnabled = true;
                GetResult dialogResult = go.GetMultiple(1, -1);
                doc.Views.RedrawEnabled = false;
                go.EnablePreSelect(false, true);

                if (dialogResult == GetResult.Option)
                {
                    // Give precedence to mouse hovering over segment when continuity is changed in scripted mode
                    FillSrfViewModel.NextContinuity = go.GetSelectedEnumValue<FillSrfContinuity>();
                }
                else if (dialogResult == GetResult.Number)
                {
                    // The cast truncates toward zero. So 1.7 gives G1, 2.9 or 5 give G2, -3 gives
                    // Internal, and -0.5 becomes 0 and gives G0.
                    var continuity = (int)go.Number();
                    if (continuity < 0)
                    {
                        FillSrfViewModel.NextContinuity = FillSrfContinuity.Internal;
                    }
                    else if (continuity == 0)
                    {
                        FillSrfViewModel.NextContinuity = FillSrfContinuity.G0;
                    }
                    else if (continuity == 1)
                    {
                        FillSrfViewModel.NextContinuity = FillSrfContinuity.G1;
                    }
                    else if (continuity >= 2)
                    {
                        FillSrfViewModel.NextContinuity = FillSrfContinuity.G2;
                    }
                }
                else if (dialogResult == GetResult.Cancel)
                {
                    // Always revert when pressing Escape or right click to cancel.
                    foreach (var item in Collection)
                        if (!initial.Contains(item))
                            item.GButton.Enabled = false;

                    Collection.Clear();
                    Collection.AddRange(initial);
                    foreach (var item in Collection)
                        item.GButton.Enabled = true;
                    result = Result.Cancel;
                    break;
                }
                else if (dialogResult == GetResult.Nothing)
                {
                    // Always finish on Enter / Space. Ok button is only useful when mouse input is used. 
                    break;
                }
                else if (dialogResult == GetResult.Object)
                {
                    // An object result with no objects just asks again.
                    if (go.ObjectCount < 1)
                    {
                        continue;
                    }

                    int num_objects = go.ObjectCount;
                    // The modifier is read once per result, so a whole batch of picks is either
                    // added or removed.
                    bool is_modifier_key_down = IsSelectionModifierDown();
                    bool should_add = !is_modifier_key_down;

                    for (int i = 0; i < num_objects; i++)
                    {
                        var oRef = go.Object(i);
                        var rhObj = oRef.Object();
                        if (rhObj is null) continue;

                        // In add mode, a pick that already matches any constraint in the view
                        // model is skipped, so the same curve or point is never added twice.
                        if (should_add && ViewModel.AllConstraints.Any(c => FillSrfViewModel.ObjRefComparer.Default.Equals(c.ObjRef, oRef))) { continue; }
                        if (should_add)
                        {
                            if (rhObj is PointObject)
                            {
                                var _ = oRef.Point();
                                rhObj.Highlight(true);
                                Collection.Add(FillSrfViewModel.ObjRefContinuity.Point(oRef));
                            }
                            else
                            {
                                var cc = oRef.Curve();
                                if (cc is null) continue;

                                // For a brep edge only that edge is highlighted, not the whole
                                // brep.
                                if (cc is BrepEdge brepEdge)
                                {
                                    var index = new ComponentIndex(ComponentIndexType.BrepEdge, brepEdge.EdgeIndex);
                                    rhObj.HighlightSubObject(index, true);
                                }
                                else
                                {
                                    rhObj.Highlight(true);
                                }

                                // A new curve constraint takes the continuity chosen most recently
                                // by number or option.
                                Collection.Add(FillSrfViewModel.ObjRefContinuity.Curve(oRef, FillSrfViewModel.NextContinuity));
                            }
                        }
                        else
                        {
                            // Matches are gathered first and removed afterwards, so Collection is
                            // not changed while the Where query is still enumerating it.
                            var toRemove = new List<FillSrfViewModel.ObjRefContinuity>();
                            foreach (var c in Collection.Where(o => FillSrfViewModel.ObjRefComparer.Default.Equals(o.ObjRef, oRef)))
                            {
                                c.GButton.Enabled = false;
                                var index = c.ObjRef.GeometryComponentIndex;

                                // Unhighlights whatever was highlighted on add: the whole object,
                                // or just its component.
                                if (index == ComponentIndex.Unset)
                                    c.ObjRef.Object().Highlight(false);
                                else
                                    c.ObjRef.Object().HighlightSubObject(index, false);

                                toRemove.Add(c);
                            }

                            foreach (var c in toRemove)
                            {
                                Collection.Remove(c);
                            }
                        }
                    }
                    ViewModel?.Document?.Views.Redraw();
                }
            }
        }

        // The loop leaves redraw disabled on every exit, so it is turned back on before returning.
        doc.Views.RedrawEnabled = true;
        return result;
    }
}
