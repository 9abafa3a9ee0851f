/*
 * Restricts chosen model-space objects to one viewport by giving each an active-in-viewport
 * override for that viewport, either on demand or automatically. Running the command picks objects
 * and writes the override at once, while its Auto option instead attaches static handlers to
 * document events. Those handlers collect ids of newly added model-space annotation objects for
 * each document, telling fresh additions apart from replacements through a replace set and a stack
 * of open transforms. When an undo record is about to end, the collected objects get the override
 * in the active viewport of the active view.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Geometry;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands
{
  [CommandStyle(Style.Hidden)]
  public class IsolateToViewportCommand : Rhino.Commands.Command
  {
    public override string EnglishName => "IsolateToViewport";

    /// <summary>
    /// Backing flag for Auto; it is static, so the setting and its event subscriptions are shared
    /// by every document in the session.
    /// </summary>
    static bool _Auto = false;
    static bool Auto
    {
      get => _Auto;
      set
      {
        // Returning on an unchanged value keeps the handlers from being attached twice, which
        // would run each of them twice per event.
        if (_Auto == value)
          return;
        if (value)
        {
          Rhino.Commands.Command.UndoRedo += UndoEvent;
          Rhino.RhinoDoc.AddRhinoObject += ObjectAdded;
          Rhino.RhinoDoc.DeleteRhinoObject += ObjectDeleted;
          Rhino.RhinoDoc.UndeleteRhinoObject += ObjectUndeleted;
          Rhino.RhinoDoc.ReplaceRhinoObject += ObjectReplaced;
          Rhino.RhinoDoc.BeforeTransformObjects += BeforeTransformObjects;
          Rhino.RhinoDoc.AfterTransformObjects += AfterTransformObjects;
        }
        else
        {
          Rhino.RhinoDoc.AfterTransformObjects -= AfterTransformObjects;
          Rhino.RhinoDoc.BeforeTransformObjects -= BeforeTransformObjects;
          Rhino.RhinoDoc.ReplaceRhinoObject -= ObjectReplaced;
          Rhino.RhinoDoc.UndeleteRhinoObject -= ObjectUndeleted;
          Rhino.RhinoDoc.DeleteRhinoObject -= ObjectDeleted;
          Rhino.RhinoDoc.AddRhinoObject -= ObjectAdded;
          Rhino.Commands.Command.UndoRedo -= UndoEvent;
        }
        _Auto = value;
      }
    }

    /// <summary>
    /// Looks up the id set stored under the document's runtime serial number; a document with no
    /// set yet reports false.
    /// </summary>
    static bool HasReference(SortedList<uint, HashSet<Guid>> references, RhinoDoc document, Guid objectId)
    {
      if (!references.TryGetValue(document.RuntimeSerialNumber, out var added_objects))
        return false;
      return added_objects.Contains(objectId);
    }

    /// <summary>
    /// Creates the document's set on first use; returns false when the id was already present.
    /// </summary>
    static bool AddReference(SortedList<uint, HashSet<Guid>> references, RhinoDoc document, Guid objectId)
    {
      if (!references.TryGetValue(document.RuntimeSerialNumber, out var added_objects))
        references.Add(document.RuntimeSerialNumber, added_objects = new HashSet<Guid>());
      return added_objects.Add(objectId);
    }

    /// <summary>
    /// Returns true only when the id was in the document's set, and drops the document's entry once
    /// its set becomes empty.
    /// </summary>
    static bool RemoveReference(SortedList<uint, HashSet<Guid>> references, RhinoDoc document, Guid objectId)
    {
      if (!references.TryGetValue(document.RuntimeSerialNumber, out var added_objects))
        references.Add(document.RuntimeSerialNumber, added_objects = new HashSet<Guid>());
      if (!added_objects.Remove(objectId))
        return false;
      if (added_objects.Count == 0)
        references.Remove(document.RuntimeSerialNumber);
      return true;
    }

    /// <summary>
    /// Ids of annotation objects added since the last undo record ended, keyed by document runtime
    /// serial number and consumed by UndoEvent.
    /// </summary>
    static readonly SortedList<uint, HashSet<Guid>> m_objects_added = new SortedList<uint, HashSet<Guid>>();
    /// <summary>
    /// Ids whose old object was just replaced; the add event that follows with the same id is then
    /// treated as a replacement, not as a new object.
    /// </summary>
    static readonly SortedList<uint, HashSet<Guid>> m_objects_in_replace = new SortedList<uint, HashSet<Guid>>();
    /// <summary>
    /// One id set per transform in progress, keyed by transform event id.
    /// </summary>
    static readonly SortedList<uint, HashSet<Guid>> m_objects_in_transform = new SortedList<uint, HashSet<Guid>>();

    static HashSet<Guid> TransformedObjects
    {
      // SortedList keeps keys ascending, so the last value belongs to the highest event id, and
      // null means no transform is open; with ids 4 and 7 open, the set for 7 is returned.
      get => m_objects_in_transform.Count > 0? m_objects_in_transform.Values[m_objects_in_transform.Values.Count - 1] : null;
    }

    static bool IsRelevantObject(RhinoObject obj)
    {
      // Only objects of the active document that are in model space and derive from
      // AnnotationObjectBase are tracked.
      var doc = RhinoDoc.ActiveDoc;
      if (doc != null && doc.RuntimeSerialNumber == obj.Document.RuntimeSerialNumber)
        return obj.Attributes.Space == ActiveSpace.ModelSpace && obj is AnnotationObjectBase;
      return false;
    }

    static void ObjectAdded(object sender, RhinoObjectEventArgs e)
    {
      if (!IsRelevantObject(e.TheObject))
        return;

      // A pending replace entry marks this add as the new half of a replacement, and removing it
      // here keeps the replace set from growing.
      if (RemoveReference(m_objects_in_replace, e.TheObject.Document, e.ObjectId))
      {
        // Inside a transform the id goes into the innermost transform set; outside one, a replaced
        // object is recorded nowhere, so replacing an annotation never counts as a new addition.
        if (TransformedObjects?.Add(e.ObjectId) is not null)
          return;
      }
      else
      {
        // A new annotation waits here until the undo record ends.
        AddReference(m_objects_added, e.TheObject.Document, e.ObjectId);
      }
    }

    static void ObjectDeleted(object sender, RhinoObjectEventArgs e)
    {
      if (!IsRelevantObject(e.TheObject))
        return;
    }

    static void ObjectUndeleted(object sender, RhinoObjectEventArgs e)
    {
      if (!IsRelevantObject(e.TheObject))
        return;

      // Clearing any pending replace entry means a later add with this id is counted as new rather
      // than as a replacement.
      RemoveReference(m_objects_in_replace, e.TheObject.Document, e.ObjectId);
    }

    static void ObjectReplaced(object sender, RhinoReplaceObjectEventArgs e)
    {
      if (!IsRelevantObject(e.OldRhinoObject))
        return;

      // Marks the id so ObjectAdded can recognise the add event that carries the same id.
      AddReference(m_objects_in_replace, e.OldRhinoObject.Document, e.ObjectId);
    }

    static void BeforeTransformObjects(object sender, RhinoTransformObjectsEventArgs e)
    {
      // Opens an empty set for this transform; AfterTransformObjects discards it by the same event
      // id.
      m_objects_in_transform.Add(e.TransformEventId, new HashSet<Guid>());
    }

    static void AfterTransformObjects(object sender, RhinoAfterTransformObjectsEventArgs e)
    {
      m_objects_in_transform.Remove(e.TransformEventId);
    }

    static void UndoEvent(object sender, UndoRedoEventArgs args)
    {
      // Acts only when the undo record is about to end, and only for the active document.
      if (args.IsBeforeEndRecording && RhinoDoc.ActiveDoc is RhinoDoc doc)
      {
        if (m_objects_added.TryGetValue(doc.RuntimeSerialNumber, out var added))
        {
          // The entry is removed before any attributes change, so these ids are handled once; if
          // no view is active they are dropped without an override.
          m_objects_added.Remove(doc.RuntimeSerialNumber);

          if (doc.Views.ActiveView is Rhino.Display.RhinoView view)
          {
            var vp_id = view.ActiveViewportID;

            foreach (var object_id in added)
            {
              if (doc.Objects.Find(object_id) is RhinoObject obj)
              {
                var attributes = obj.Attributes;
                attributes.AddActiveInViewportOverride(vp_id, true);
                // The final argument makes the change quiet.
                doc.Objects.ModifyAttributes(obj.Id, attributes, true);
              }
            }
          }
        }
      }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Page-space layouts are rejected because the override belongs to a model or detail
      // viewport.
      if (doc.ActiveSpace != ActiveSpace.ModelSpace)
      {
        RhinoApp.WriteLine($"Must have a detail or a model viewport active to run this command");
        return Result.Cancel;
      }

      var go = new GetObject();
      go.SetCustomGeometryFilter((obj, _, _) => obj.Attributes.Space != ActiveSpace.PageSpace);
      // The toggle starts at the current Auto state.
      var toggle = new OptionToggle(Auto, "Disabled", "Enabled");
      var index_toggle = go.AddOptionToggle("Auto", ref toggle);

      // Asks for at least one object with no upper limit; choosing the Auto option ends the pick
      // with GetResult.Option instead.
      var get_rc = go.GetMultiple(1, 0);
      switch (get_rc)
      {
        case GetResult.Option:
          var option = go.Option();
          if (option is not null && option.Index == index_toggle && option.OptionType == CommandLineOptionType.Toggle)
          {
            // Changing Auto attaches or detaches the event handlers and ends the command without
            // touching any objects.
            Auto = option.CurrentToggleValue.Value;
            return Result.Success;
          }
          break;

        case GetResult.Object:
          // The viewport where the objects were picked is used, falling back to the active view
          // when there is no pick view.
          var view_id = (go.View() ?? doc.Views.ActiveView).ActiveViewportID;

          for (int i = 0; i < go.ObjectCount; i++)
          {
            var obj_ref = go.Object(i);
            var attributes = obj_ref.Object().Attributes;
            attributes.AddActiveInViewportOverride(view_id, true);
            // The change is quiet only when the command is not run interactively.
            doc.Objects.ModifyAttributes(obj_ref, attributes, mode != RunMode.Interactive);
          }
          break;
      }
      return Result.Success;
    }
  }
}
