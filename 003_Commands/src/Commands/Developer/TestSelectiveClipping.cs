/*
 * Sets which clipping planes affect either a set of chosen objects or one layer. The user first
 * picks an attachment mode, then selects objects (excluding clipping planes) or picks a layer in a
 * dialog, then picks Normal, None or SpecificPlanes. SpecificPlanes prompts for planes whose ids
 * become the participation list. Objects get their attributes edited and committed, a layer is
 * edited directly, and all views are redrawn at the end.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.Hidden)]
    public class TestSelectiveClipping : Command
    {
        public override string EnglishName => "TestSelectiveClipping";
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // True means the objects are picked below, false means a layer is picked.
            bool byObject = true;

            // "ByLayer" is the label for false and "ByObject" the label for true; the initial true
            // is the default offered.
            Result rc = RhinoGet.GetBool("Attachment Mode", false, "ByLayer", "ByObject", ref byObject);
            if (rc != Result.Success)
                return rc;

            // Starts at the current layer so the layer dialog opens with it preselected; in object
            // mode this value is not used again.
            int layerIndex = doc.Layers.CurrentLayerIndex;
            ObjRef[] objRefs = null;
            if ( byObject )
            {
                // The mask allows every object type except clipping planes, so the planes
                // themselves cannot be given participation settings here.
                rc = RhinoGet.GetMultipleObjects("Select objects", false, ObjectType.AnyObject & ~ObjectType.ClipPlane, out objRefs);
                if (rc != Result.Success)
                    return rc;
            }
            else
            {
                bool hasPlaceHolders = false;
                if (!Rhino.UI.Dialogs.ShowSelectLayerDialog(ref layerIndex, "Select Layer", false, false, ref hasPlaceHolders))
                    return Result.Cancel;
            }

            using (GetOption go = new GetOption())
            {
                go.SetCommandPrompt("Clipping");
                int idxNormal = go.AddOption("Normal");
                int idxNone = go.AddOption("None");
                int idxSpecific = go.AddOption("SpecificPlanes");

                go.Get();
                if (go.CommandResult() != Result.Success)
                    return go.CommandResult();

                List<System.Guid> specificPlanes = null;
                // Only SpecificPlanes leads to a second selection. Each plane's ObjRef is disposed
                // once its id has been copied into the list.
                if (idxSpecific == go.OptionIndex())
                {
                    ObjRef[] clipping;
                    rc = RhinoGet.GetMultipleObjects("Select clipping planes", false, ObjectType.ClipPlane, out clipping);
                    if (rc != Result.Success)
                        return rc;

                    specificPlanes = new List<Guid>();
                    foreach (ObjRef obj_ref in clipping)
                    {
                        specificPlanes.Add(obj_ref.ObjectId);
                        obj_ref.Dispose();
                    }
                }

                // Only one of the Normal and None tests can match this index; the specific list is
                // applied whenever it holds at least one id.
                int index = go.OptionIndex();
                if (byObject)
                {
                    if (objRefs == null || objRefs.Length<1)
                        return Result.Failure;

                    foreach(var or in objRefs)
                    {
                        var rhObj = or.Object();
                        if (null != rhObj)
                        {
                            var attributes = rhObj.Attributes;
                            // The source is switched to FromObject on every selected object,
                            // whichever clipping option was picked.
                            attributes.ClipParticipationSource = Rhino.DocObjects.ObjectClipParticipationSource.FromObject;

                            if (idxNormal == index)
                                attributes.SetClipParticipationForAll();
                            if (idxNone == index)
                                attributes.SetClipParticipationForNone();
                            if (null != specificPlanes && specificPlanes.Count > 0)
                                attributes.SetClipParticipationList(specificPlanes);
                            // Attribute edits reach the document object only through
                            // CommitChanges.
                            rhObj.CommitChanges();
                        }
                        or.Dispose();
                    }
                }
                else
                {
                    // The layer is changed through its own methods, with no commit call here; the
                    // redraw below makes the result visible.
                    var layer = doc.Layers[layerIndex];
                    if (idxNormal == index)
                        layer.SetClipParticipationForAll();
                    if (idxNone == index)
                        layer.SetClipParticipationForNone();
                    if (null != specificPlanes && specificPlanes.Count > 0)
                        layer.SetClipParticipationList(specificPlanes);
                }
            }

            doc.Views.Redraw();
            return Result.Success;
        }
    }
}
