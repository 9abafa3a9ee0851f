using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using static Rhino.Input.Custom.GetObject;
using Rhino.Input.Custom;
using Rhino.Input;
using Rhino.Runtime;
using Rhino.UI.Controls;
using Rhino.UI.Forms;

namespace Commands.Commands.GlobalEdgeContinuity
{
    public class GlobalEdgeContinuityCommand : Command
    {
        public GlobalEdgeContinuityCommand()
        {
        }

        public override string EnglishName => LOC.COMMANDNAME("GlobalEdgeContinuity");

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // The view model is cached per document in RuntimeData, so repeated runs reuse one
            // session.
            var model = GlobalEdgeContinuityViewModel.FromDocument(doc);
            if (model == null) return Result.Failure;

            // A data provider supplies the input — no geometry to pick.
            bool hasProvider = model.DataProvider != null || GECDataBridge.Instance.Provider != null;

            TakeInput(doc, model, hasProvider);

            // An empty session ends the command unless the picker asked for the panel anyway;
            // Enter with nothing picked leaves ShowPanelWithoutData true, Escape clears it.
            if (model.Session.Guids.Count == 0 && !model.ShowPanelWithoutData)
                return Result.Cancel;

            Panels.OpenPanel(GECPanel.PanelId);
            var panel = GECPanel.FromDocument(doc.RuntimeSerialNumber);
            if (panel?.ViewModel == null)
                return Result.Failure;

            // Runs only after the panel exists, so the published rows have a bound view to land
            // in.
            model.UpdateData();
            return Result.Success;
        }

        /// <summary>
        /// Seeds the session by picking objects when it is empty, or adds the
        /// currently selected evaluable objects to it otherwise. Nothing is
        /// picked when a provider supplies the input.
        /// </summary>
        internal static void TakeInput(RhinoDoc doc, GlobalEdgeContinuityViewModel model, bool hasProvider)
        {
            // Turned on before the provider check so a rerun always shows the viewport feedback,
            // even when no input is taken.
            model.ConduitVisible = true;

            if (hasProvider)
            {
                return;
            }

            // An empty session is seeded by an interactive pick; a non-empty one only grows from
            // the current selection, so a rerun never discards earlier objects.
            if (model.Session.Guids.Count == 0)
                model.Session.GetData(PickObjects(model));
            else
            {
                // Add the currently selected evaluable objects, then deselect them.
                var picked = doc.Objects.GetSelectedObjects(false, false)
                    .Where(GecSession.IsEvaluated)
                    .Select(o => o.Id)
                    .ToList();
                // With nothing evaluable selected the selection is left untouched.
                if (picked.Count == 0)
                    return;

                // Deselecting first keeps the added objects from staying highlighted over the
                // dots.
                doc.Objects.UnselectAll();
                model.AddObjects(picked);
            }
        }

        private static List<Guid> PickObjects(GlobalEdgeContinuityViewModel model)
        {
            // Escape cancels the command; Enter continues with whatever was picked.
            model.ShowPanelWithoutData = true;

            var picked = new List<Guid>();
            var gc = new GetObject();

            gc.GeometryFilter = ObjectType.Brep | ObjectType.Surface | ObjectType.SubD | ObjectType.Extrusion;
            gc.SetCommandPrompt(Localization.LocalizeString("Select surfaces or polysurfaces to evaluate, or press Enter to continue", 2624));
            gc.AcceptNothing(true);

            GetResult res;
            do
            {
                // Minimum 1, maximum 0 means any number of objects; AcceptNothing lets Enter
                // return Nothing instead of prompting again.
                res = gc.GetMultiple(1, 0);
                if (res == GetResult.Nothing)
                {
                    break;
                }
                if (res == GetResult.Cancel)
                {
                    // Escape ends the input without showing an empty panel.
                    model.ShowPanelWithoutData = false;
                    return picked;
                }
            } while (res != GetResult.Object);

            // The geometry filter can still let through objects that the session does not
            // evaluate, so they are filtered again here.
            picked.AddRange(
                gc.Objects()
                    .Where(obj => GecSession.IsEvaluated(obj.Object()))
                    .Select(obj => obj.ObjectId));

            return picked;
        }

        /// <summary>
        /// Picks objects for the panel's Add/Remove buttons and returns the ids
        /// of those that can be evaluated; null when nothing was picked.
        /// </summary>
        internal static List<Guid> PickEvaluated(RhinoDoc doc, string prompt)
        {
            var go = new GetObject();
            go.SetCommandPrompt(prompt);
            go.GeometryFilter = ObjectType.Brep | ObjectType.Surface | ObjectType.SubD | ObjectType.Extrusion;
            go.AcceptNothing(true);
            // Keeps the user's preselection so picked objects add to it instead of replacing it.
            go.DeselectAllBeforePostSelect = false;

            // Enter, Escape or an empty pick all yield null, which callers treat as no change.
            if (go.GetMultiple(1, 0) != GetResult.Object || go.ObjectCount < 1)
                return null;

            var ids = new List<Guid>();
            for (int i = 0; i < go.ObjectCount; i++)
            {
                var rhinoObject = go.Object(i).Object();
                if (GecSession.IsEvaluated(rhinoObject))
                    ids.Add(rhinoObject.Id);
            }

            // The returned list may be empty when none of the picked objects are evaluable.
            doc.Objects.UnselectAll();
            return ids;
        }

        internal static void ShowPanelForDataProvider(RhinoDoc doc)
        {
            // No picking: open the panel and refresh its ViewModel, if it exists.
            Panels.OpenPanel(GECPanel.PanelId);
            GECPanel.FromDocument(doc.RuntimeSerialNumber)?.ViewModel?.UpdateData();
        }
    }
}
