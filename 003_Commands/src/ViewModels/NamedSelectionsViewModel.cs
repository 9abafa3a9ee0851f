/*
 * Keeps a tree of named selections for one Rhino document, found by its runtime serial, and keeps
 * that tree in step with document events. Object event handlers put ids into pending lists and
 * subscribe RhinoApp_Idle once. The idle pass drains those lists, marks entries deleted or
 * restored, turns copied objects into copy selections, then unsubscribes. SaveSelections
 * serializes the top-level selections into ArchiveBytes with BinaryFormatter, and
 * ReadSavedNamedSelectionArray rebuilds them through a type-restricting binder. Each object in a
 * selection carries NamedSelectionsUserData that lists the selections referencing it, which is how
 * copies and imports are matched.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using Rhino.UI.Forms;
using Rhino.Runtime;
using Eto.Forms;
using Rhino.Resources;

namespace Commands.ViewModels
{

  /// <summary>
  /// Rhino.UI.ViewModel supplies SetProperty and RaisePropertyChanged, which this class uses to
  /// tell bound views that TreeGridCollection or SelectedItem changed.
  /// </summary>
  public class NamedSelectionsViewModel:Rhino.UI.ViewModel
  {
    /// <summary>
    /// Ids of undeleted or deleted objects. RhinoApp_Idle passes them to ProcessDocumentUpdates and
    /// then clears the list.
    /// </summary>
    private readonly List<Guid> m_modified_objects_list = new List<Guid>();
    /// <summary>
    /// Ids of replaced objects. ProcessAddedObjects uses them to re-check the selections that
    /// contain an id, instead of treating the object as a copy.
    /// </summary>
    private readonly List<Guid> m_replaced_objects_list = new List<Guid>();
    /// <summary>
    /// Ids added outside a file read. ProcessAddedObjects checks them for copied user data.
    /// </summary>
    private readonly List<Guid> m_added_objects_list = new List<Guid>();
    /// <summary>
    /// Static, so every instance shares it. It holds ids added while a document is being read
    /// (m_reading_doc), and ReadSavedNamedSelectionArray clears it after matching those objects
    /// against selections.
    /// </summary>
    private static readonly List<Guid> g_imported_objects = new List<Guid>();
    /// <summary>
    /// Top-level items that ValidateSelections took out of the tree because their live count
    /// dropped to zero. RestoreDeletedParentItems and SetSelectionCopy can still find them here.
    /// </summary>
    private List<NsGridItem> DeletedTreeItems { get; } = new List<NsGridItem>();
    /// <summary>
    /// The serialized List&lt;NamedSelection&gt;. SaveSelections sets it to null when the tree is
    /// empty, and ReadSavedNamedSelectionArray sets it to null after a successful read, so one
    /// archive is loaded only once.
    /// </summary>
    public byte[] ArchiveBytes { get; set; }
    /// <summary>
    /// Every document event handler that checks a serial compares against this value. A value of 0
    /// makes CreateNamedSectionButtonClick fall back to RhinoDoc.ActiveDoc.
    /// </summary>
    public uint DocumentRuntimeSerial { get; set; }

    /// <summary>
    /// When false, SaveSelections and RefreshCollection return at once, so neither the archive nor
    /// the view is updated.
    /// </summary>
    public bool DrawingEnabled { get; set; } = true;

    /// <summary>
    /// True from BeginOpenDocument until NewDoc_Idle runs. While it is set, added object ids go to
    /// g_imported_objects instead of m_added_objects_list.
    /// </summary>
    private bool m_reading_doc;

    /// <summary>
    /// DeleteNamedSelectionButtonClick appends the live collection object here, not a copy of it,
    /// so later edits to the tree are visible through each stored entry.
    /// </summary>
    private List<TreeGridItemCollection> TreeGridUndoList = new List<TreeGridItemCollection>();
    private TreeGridItemCollection m_tree_grid_collection = new TreeGridItemCollection();
    public TreeGridItemCollection TreeGridCollection
    {
      get => m_tree_grid_collection;
      // SetProperty stores the new collection and raises a change for TreeGridCollection, so
      // replacing the whole collection redraws the grid.
      set => SetProperty(value, ref m_tree_grid_collection, nameof(TreeGridCollection));
    }
    /// <summary>
    /// Binds the instance to one document. Handlers ignore events whose serial differs.
    /// </summary>
    public NamedSelectionsViewModel(uint documentRuntimeSerial)
    {
      DocumentRuntimeSerial = documentRuntimeSerial;
    }
    /// <summary>
    /// Leaves DocumentRuntimeSerial at 0, so document lookups by serial return null except where
    /// code falls back to the active document.
    /// </summary>
    public NamedSelectionsViewModel()
    {

    }

    /// <summary>
    /// Records whether the document handlers are attached, so a second enable does not attach them
    /// twice.
    /// </summary>
    private bool IsDocumentEventWatchingEnabled { get; set; }
    /// <summary>
    /// Enabling attaches each document handler once. A repeated call returns early, because a
    /// second += would make every event run its handler twice. Disabling detaches all of them and
    /// RhinoApp_Idle; removing a handler that was never added has no effect on a C# event.
    /// </summary>
    public void WatchDocumentObjects(bool enabled)
    {
      if (enabled)
      {
        if (IsDocumentEventWatchingEnabled)
          return;
        RhinoDoc.DeleteRhinoObject += RhinoDoc_DeleteRhinoObject;
        RhinoDoc.UndeleteRhinoObject += RhinoDoc_UndeleteRhinoObject;
        RhinoDoc.BeginSaveDocument += RhinoDoc_BeginSaveDocument;
        RhinoDoc.NewDocument += RhinoDoc_NewDocument;
        RhinoDoc.AddRhinoObject += RhinoDoc_AddRhinoObject;
        RhinoDoc.ReplaceRhinoObject += RhinoDoc_ReplaceRhinoObject;
        RhinoDoc.EndOpenDocument += RhinoDoc_EndOpenDocument;
        RhinoDoc.BeginOpenDocument += RhinoDoc_BeginOpenDocument;
        // Arms an idle pass right away, so a pending ArchiveBytes gets loaded by the empty-tree
        // check in RhinoApp_Idle.
        if (!m_idle)
        {
          m_idle = true;
          RhinoApp.Idle += RhinoApp_Idle;
        }
      }
      else
      {
        RhinoDoc.DeleteRhinoObject -= RhinoDoc_DeleteRhinoObject;
        RhinoDoc.UndeleteRhinoObject -= RhinoDoc_UndeleteRhinoObject;
        RhinoDoc.BeginOpenDocument -= RhinoDoc_BeginOpenDocument;
        RhinoDoc.BeginSaveDocument -= RhinoDoc_BeginSaveDocument;
        RhinoDoc.NewDocument -= RhinoDoc_NewDocument;
        RhinoDoc.AddRhinoObject -= RhinoDoc_AddRhinoObject;
        RhinoDoc.ReplaceRhinoObject -= RhinoDoc_ReplaceRhinoObject;
        RhinoDoc.EndOpenDocument -= RhinoDoc_EndOpenDocument;
        RhinoApp.Idle -= RhinoApp_Idle;
      }
      IsDocumentEventWatchingEnabled = enabled;
    }

    /// <summary>
    /// Runs for a new document event from any document, because it has no serial check. On macOS it
    /// returns without touching the tree; elsewhere it empties the tree and the deleted list.
    /// </summary>
    private void RhinoDoc_NewDocument(object sender, DocumentEventArgs e)
    {
      if (HostUtils.RunningOnOSX)
      {
        return;
      }

      TreeGridCollection = new TreeGridItemCollection();
      DeletedTreeItems.Clear();
      RefreshCollection();
    }

    /// <summary>
    /// Runs for this document only. A plain open starts from an empty tree, while a merge keeps the
    /// current selections so imported objects can join them. Both paths clear the static import
    /// list and set m_reading_doc, so later AddRhinoObject calls record imports.
    /// </summary>
    private void RhinoDoc_BeginOpenDocument(object sender, DocumentOpenEventArgs e)
    {
      if (e.DocumentSerialNumber != DocumentRuntimeSerial)
      {
        return;
      }

      if (!e.Merge)
      {
        TreeGridCollection = new TreeGridItemCollection();
        DeletedTreeItems.Clear();
        RefreshCollection();
      }

      g_imported_objects.Clear();
      m_reading_doc = true;
    }
    /// <summary>
    /// After a plain open (not a reference and not a merge), the tree and the pending lists are
    /// cleared if no object in the document is selected. In every case for this document,
    /// NewDoc_Idle is queued so the archive is read once the open has finished.
    /// </summary>
    private void RhinoDoc_EndOpenDocument(object sender, DocumentOpenEventArgs e)
    {
      if (e.DocumentSerialNumber != DocumentRuntimeSerial)
      {
        return;
      }

      if (!e.Reference && !e.Merge)
      {
        var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentRuntimeSerial);
        if (doc != null)
        {
          var objects = doc.Objects.GetObjectList(new ObjectEnumeratorSettings()
          {
            NormalObjects = true,
            IncludeGrips = true,
            ReferenceObjects = true
          });

          // IsSelected(true) returns a value above 0 for objects that are selected whole or
          // through sub-objects.
          var selectedObjects = objects.Where(i => i.IsSelected(true) > 0);
          if (!selectedObjects.ToList().Any())
          {
            TreeGridCollection = new TreeGridItemCollection();
            DeletedTreeItems.Clear();
            m_added_objects_list.Clear();
            m_modified_objects_list.Clear();
            m_replaced_objects_list.Clear();
            RefreshCollection();
          }
        }
      }
      RhinoApp.Idle += NewDoc_Idle;
    }

    /// <summary>
    /// Skips saves with no file name and saves to names ending in ".tmp". Any other save serializes
    /// the tree into ArchiveBytes first, so the bytes reflect the current selections.
    /// </summary>
    private void RhinoDoc_BeginSaveDocument(object sender, DocumentSaveEventArgs e)
    {
      if (string.IsNullOrEmpty(e.FileName) || e.FileName.EndsWith(".tmp"))
        return;
      SaveSelections();
    }
    /// <summary>
    /// Runs once after a document opens and then detaches itself. The archive is read before
    /// m_reading_doc is cleared, so the ids imported during the open are matched first and later
    /// adds count as ordinary additions.
    /// </summary>
    private void NewDoc_Idle(object sender, EventArgs e)
    {
      ReadSavedNamedSelectionArray();
      RefreshCollection();
      RhinoApp.Idle -= NewDoc_Idle;
      m_reading_doc = false;
    }
    /// <summary>
    /// Records the id for ProcessAddedObjects. The m_idle check keeps RhinoApp_Idle subscribed only
    /// once per batch of events.
    /// </summary>
    private void RhinoDoc_ReplaceRhinoObject(object sender, RhinoReplaceObjectEventArgs e)
    {
      if (e.Document.RuntimeSerialNumber != DocumentRuntimeSerial)
        return;

      m_replaced_objects_list.Add(e.ObjectId);
      if (m_idle)
        return;
      m_idle = true;
      RhinoApp.Idle += RhinoApp_Idle;
    }
    /// <summary>
    /// Has no serial check. Ids from other documents get queued too, and ProcessAddedObjects skips
    /// them because FindId on this document returns null. During a read, each imported id is stored
    /// once.
    /// </summary>
    private void RhinoDoc_AddRhinoObject(object sender, RhinoObjectEventArgs e)
    {
      if (!m_reading_doc)
        m_added_objects_list.Add(e.ObjectId);
      else
      {
        if (!g_imported_objects.Contains(e.ObjectId))
          g_imported_objects.Add(e.ObjectId);
      }

      if (m_idle)
        return;
      m_idle = true;
      RhinoApp.Idle += RhinoApp_Idle;
    }

    /// <summary>
    /// An undeleted object goes to the modified list, so ProcessDocumentUpdates can restore the
    /// selections or entries that reference it.
    /// </summary>
    private void RhinoDoc_UndeleteRhinoObject(object sender, RhinoObjectEventArgs e)
    {

      if (e.TheObject.Document.RuntimeSerialNumber != DocumentRuntimeSerial)
        return;

      m_modified_objects_list.Add(e.ObjectId);
      if (m_idle)
        return;
      m_idle = true;

      RhinoApp.Idle += RhinoApp_Idle;
    }

    /// <summary>
    /// Deletions are ignored while the tree is empty, because no selection can reference the
    /// object.
    /// </summary>
    private void RhinoDoc_DeleteRhinoObject(object sender, RhinoObjectEventArgs e)
    {

      if (e.TheObject.Document.RuntimeSerialNumber != DocumentRuntimeSerial)
        return;

      if (!TreeGridCollection.Any())
        return;

      m_modified_objects_list.Add(e.ObjectId);
      if (m_idle)
        return;
      m_idle = true;


      RhinoApp.Idle += RhinoApp_Idle;
    }

    /// <summary>
    /// Loads a pending archive only when the tree is empty and bytes exist, which avoids adding the
    /// same selections twice.
    /// </summary>
    public void RunStartupEvent()
    {
      if (!TreeGridCollection.Any())
      {
        if (ArchiveBytes != null)
          ReadSavedNamedSelectionArray();
      }
    }

    /// <summary>
    /// The one place that drains the pending lists. Without a command-specific exit it runs, in
    /// order: copies among added objects, then imported objects, then deletes and undeletes, then a
    /// pending archive if the tree is empty. It ends by clearing all lists and detaching itself, so
    /// the next event arms it again.
    /// </summary>
    private void RhinoApp_Idle(object sender, EventArgs e)
    {
      // Keeps m_idle true while this pass runs, so handlers that fire meanwhile do not subscribe
      // again.
      m_idle = true;


      // Makes sure that we aren't modifying the underlying document while blocking is occurring
      var last_command_name = Rhino.Commands.Command.LookupCommandName(Rhino.Commands.Command.LastCommandId, true);

      // LookupCommandName with true gives the English name, which is lower-cased here. For a name
      // containing "make2d", pending additions and modifications are dropped and only empty
      // selections are pruned. The replaced list is left as it is.
      if (last_command_name != null && last_command_name.ToLower().Contains("make2d"))
      {
        m_added_objects_list.Clear();
        m_modified_objects_list.Clear();
        ValidateSelections();
        RhinoApp.Idle -= RhinoApp_Idle;
        m_idle = false;
        return;
      }

      // Same early exit for any command whose English name contains "blockedit".
      if (last_command_name != null && last_command_name.ToLower().Contains("blockedit"))
      {
        m_added_objects_list.Clear();
        m_modified_objects_list.Clear();
        ValidateSelections();
        RhinoApp.Idle -= RhinoApp_Idle;
        m_idle = false;
        return;
      }

      // For the command named exactly "block", deletions and undeletions are applied, but added
      // ids are never checked for copies before all lists are cleared.
      if (last_command_name != null && last_command_name.ToLower().Equals("block"))
      {
        ProcessDocumentUpdates();
        ReadNamedSelectionsBool = false;
        RefreshCollection();
        m_added_objects_list.Clear();
        m_modified_objects_list.Clear();
        m_replaced_objects_list.Clear();
        RhinoApp.Idle -= RhinoApp_Idle;
        m_idle = false;
        return;
      }

      if (m_added_objects_list.Any())
        ProcessAddedObjects();

      if (g_imported_objects.Any())
        ReadSavedNamedSelectionArray();

      if (m_modified_objects_list.Any())
        ProcessDocumentUpdates();

      // Covers an archive assigned after the tree was last emptied, for example while the
      // document's data was being restored.
      if (!TreeGridCollection.Any())
        if (ArchiveBytes != null)
          ReadSavedNamedSelectionArray();


      ReadNamedSelectionsBool = false;
      RefreshCollection();
      m_added_objects_list.Clear();
      m_modified_objects_list.Clear();
      m_replaced_objects_list.Clear();
      RhinoApp.Idle -= RhinoApp_Idle;
      m_idle = false;
    }

    /// <summary>
    /// Serializes only top-level rows whose NamedSelection is present and not marked deleted. An
    /// empty tree sets ArchiveBytes to null. A tree whose rows are all filtered out returns without
    /// writing, so ArchiveBytes keeps its previous value.
    /// </summary>
    public void SaveSelections()
    {
      if (!DrawingEnabled)
      {
        return;
      }
      if (TreeGridCollection.Count < 1)
      {
        ArchiveBytes = null;
        return;
      }

      using (var stream = new MemoryStream())
      {
        var nsSelections = TreeGridCollection.Where(i => i is NsGridItem tgi && tgi.NamedSelection != null && !tgi.NamedSelection.IsDeleted)
          .OfType<NsGridItem>().Select(i => i.NamedSelection).ToList();
        if (!nsSelections.Any())
        {
          return;
        }

        // BinaryFormatter writes the whole graph of each NamedSelection, including its object
        // groups, grips and sub-object children.
        var formatter = new BinaryFormatter();
        formatter.Serialize(stream, nsSelections);
        ArchiveBytes = stream.ToArray();
      }
    }

    /// <summary>
    /// Set to false after each archive read and at the end of each idle pass.
    /// </summary>
    public bool ReadNamedSelectionsBool { get; set; }

    /// <summary>
    /// With archive bytes, each stored selection whose Id is not in the tree is added with its
    /// child rows built. An Id already present means the document was merged or imported, so the
    /// imported objects carrying user data get copy selections instead. Without bytes, only the
    /// imported-object pass runs. Both paths finish by re-enabling event watching, which the guard
    /// makes idempotent.
    /// </summary>
    public void ReadSavedNamedSelectionArray()
    {
      var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentRuntimeSerial);
      if (doc == null)
      {
        return;
      }

      if (ArchiveBytes != null && ArchiveBytes.Any())
      {
        // The binder makes deserialization throw for any type outside its list, and that exception
        // passes out of this method.
        var formatter = new BinaryFormatter { Binder = new NamedSelectionsBinder() };
        var stream = new MemoryStream(ArchiveBytes);
        // If the payload is not a List<NamedSelection>, the method returns early. ArchiveBytes and
        // the import list are kept, and watching is not re-enabled.
        if (!(formatter.Deserialize(stream) is List<NamedSelection> list))
        {
          return;
        }

        // One bitmap instance is shared by every restored top-level row.
        var bitmap = Rhino.Resources.Assets.Rhino.Eto.Bitmaps.TryGet(ResourceIds.NamedSelectionsObjectPng);
        foreach (var ns in list)
        {
          var grid_item = new NsGridItem
          {
            NamedSelection = ns,
            Bitmap = bitmap
          };
          // Matches by selection Id, not by name, so a renamed selection is still recognised as
          // the same one.
          if (TreeGridCollection.OfType<NsGridItem>()
                .FirstOrDefault(c => c.NamedSelection.Id == ns.Id) == null)
          {
            CreateChildObjects(grid_item);
            TreeGridCollection.Add(grid_item);
          }
          else
          {

            // The first stored selection that is already present handles every imported object and
            // clears the list. Later duplicates then loop over an empty list.
            foreach (var imported_id in g_imported_objects)
            {
              var ro = doc.Objects.FindId(imported_id);
              if (HasUserData(ro))
              {
                if (ro.Attributes.UserData.Find(typeof(NamedSelectionsUserData)) is NamedSelectionsUserData userData)
                {
                  SetSelectionCopy(ro, userData);
                }
              }
            }
            g_imported_objects.Clear();
          }
        }
        g_imported_objects.Clear();
        ArchiveBytes = null;
      }

      else
      {
        foreach (var imported_id in g_imported_objects)
        {
          var ro = doc.Objects.FindId(imported_id);
          if (HasUserData(ro))
          {
            if (ro.Attributes.UserData.Find(typeof(NamedSelectionsUserData)) is NamedSelectionsUserData userData)
            {
              SetSelectionCopy(ro, userData);
            }
          }
        }
        g_imported_objects.Clear();
      }

      WatchDocumentObjects(true);

      ReadNamedSelectionsBool = false;
    }
    /// <summary>
    /// Combines the added and modified ids, each list made distinct on its own. An id in both lists
    /// is therefore handled twice. Missing objects are skipped. A replaced id has its flags
    /// re-evaluated and the child rows rebuilt in every selection that holds it. Any other object
    /// whose user data names a different object id is a copy: copying A to B gives B user data that
    /// still says A, and that mismatch triggers SetSelectionCopy.
    /// </summary>
    private void ProcessAddedObjects()
    {

      var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentRuntimeSerial);
      if (doc == null)
      {
        return;
      }

      var added_and_modified_ids_list = new List<Guid>();
      added_and_modified_ids_list.AddRange(m_added_objects_list.Distinct());
      added_and_modified_ids_list.AddRange(m_modified_objects_list.Distinct());
      foreach (var id in added_and_modified_ids_list)
      {
        var ro = doc.Objects.FindId(id);

        if (ro == null)
        {
          continue;
        }
        if (m_replaced_objects_list.Contains(id))
        {
          foreach (var grid_item in NamedSelectionContainsGuid(id))
          {
            RemovePortionOfSelection(grid_item, id);
            CreateChildObjects(grid_item);
          }
          continue;
        }
        if (HasUserData(ro))
        {
          if (ro.Attributes.UserData.Find(typeof(NamedSelectionsUserData)) is NamedSelectionsUserData userData)
          {
            if (userData.NamedSelectionObjectId != ro.Id)
            {
              SetSelectionCopy(ro, userData);
            }
          }
        }
      }
      // Gives every top-level selection a fresh random ParentId. Within one batch,
      // SetSelectionCopy finds the copy selection it just made by ParentId and appends to it. In a
      // later batch no ParentId matches, so a new copy selection is created.
      foreach (var container in TreeGridCollection.OfType<NsGridItem>())
      {
        container.NamedSelection.ParentId = Guid.NewGuid();
      }
      ValidateSelections();

      m_added_objects_list.Clear();
      m_replaced_objects_list.Clear();
      m_modified_objects_list.Clear();
      // Persists the updated tree so the archive includes the copies.
      SaveSelections();
    }

    /// <summary>
    /// Returns each top-level selection that references the id as an object, grip owner or
    /// sub-object child. A selection can appear several times, once per matching category and once
    /// per matching sub-object group.
    /// </summary>
    private List<NsGridItem> NamedSelectionContainsGuid(Guid guid)
    {
      var returning_grid_item_collection = new List<NsGridItem>();
      foreach (var named_selection in TreeGridCollection.OfType<NsGridItem>().ToList())
      {
        if (named_selection.NamedSelection.StandardObjectTypes
          .Select(s => s.ObjectsMap.Where(c => c.Key == guid)).Any(matches => matches.Any()))
        {
          returning_grid_item_collection.Add(named_selection);
        }
        if (named_selection.NamedSelection.Grips.GripList.Any(g => g.Id == guid))
        {
          returning_grid_item_collection.Add(named_selection);
        }

        var nsSubObjectList = named_selection.NamedSelection.SubObjects;
        returning_grid_item_collection.AddRange(nsSubObjectList.Where(soo => soo.SubObjectChildren.Any(s => s.Id == guid))
          .Select(soo => named_selection));
      }
      return returning_grid_item_collection;
    }

    /// <summary>
    /// For each selection listed in the object's user data, the method finds the source item, first
    /// in the tree and then among DeletedTreeItems. It then finds or creates a copy selection whose
    /// ParentId is the source's Id. Every entry keyed by the original object id is copied under the
    /// new object's id. If anything was copied, the child rows are rebuilt, the object's user data
    /// is rewritten to point at the copy, and a new copy selection is added to the tree.
    /// </summary>
    private void SetSelectionCopy(RhinoObject ro, NamedSelectionsUserData userData)
    {
      var parent_container_ids = userData.NamedSelectionReferences;
      var original_object_id = userData.NamedSelectionObjectId;
      var subObjectCopyWarning = false;
      foreach (var id in parent_container_ids)
      {
        var tree_item = TreeGridCollection.OfType<NsGridItem>().FirstOrDefault(c => c.NamedSelection.Id == id);
        if (tree_item == null && DeletedTreeItems.Any())
        {
          var deleted_item = DeletedTreeItems.FirstOrDefault(c => c.NamedSelection.Id == id);
          if (deleted_item != null)
          {
            tree_item = deleted_item;
          }
        }
        if (tree_item != null)
        {
          var any_copies = false;
          // An existing copy made earlier in the same idle batch has ParentId equal to the source
          // Id. Appending to it keeps several copied objects in one copy selection.
          var nsParent = TreeGridCollection.OfType<NsGridItem>().FirstOrDefault(c => c.NamedSelection.ParentId == id);

          NsGridItem selectionParentItem;

          if (nsParent == null)
          {
            // For a source named "Walls", this gives "Walls - Copy" (the word "Copy" is localized)
            // as long as that name is free.
            var auto_selection_name = AutoGenerateSelectionName(tree_item.NamedSelection.Name);
            selectionParentItem = new NsGridItem
            {
              Bitmap = tree_item.Bitmap,
              NamedSelection = new NamedSelection()
              {
                Name = auto_selection_name,
                ParentId = tree_item.NamedSelection.Id
              }
            };
          }
          else
          {
            selectionParentItem = nsParent;
          }

          var StandardObjectList = selectionParentItem.NamedSelection.StandardObjectTypes;

          foreach (var so in tree_item.NamedSelection.StandardObjectTypes)
          {
            NsGridChildObject gc = null;
            // The source groups are keyed by the original object id, so only groups that held the
            // copied object take part.
            so.ObjectsMap.TryGetValue(original_object_id, out gc);
            if (gc != null)
            {
              var listChildObject = new NsGridChildObject
              {
                Id = ro.Id, ObjectType = ro.ObjectType, IsDeleted = ro.IsDeleted
              };
              // Each match becomes a separate new group holding one entry, even when an earlier
              // match had the same object type.
              var standardObject = new NsStandardObject
              {
                LocalName = so.LocalName,
                ObjectType = so.ObjectType
              };
              standardObject.ObjectsMap.Add(listChildObject.Id, listChildObject);
              StandardObjectList.Add(standardObject);
              any_copies = true;
            }
          }

          foreach (var source_sub_object in tree_item.NamedSelection.SubObjects)
          {
            var copy_from_list = source_sub_object.SubObjectChildren.Where(c => c.Id == original_object_id).ToList();
            if (!copy_from_list.Any())
              continue;

            // Component copies are made only for instance references. Other object types set the
            // warning printed at the end and get no sub-object entries.
            if (ro.ObjectType != ObjectType.InstanceReference)
            {
              subObjectCopyWarning = true;
              continue;
            }

            var componentSubObject = new NsSubObject
            {
              LocalName = source_sub_object.LocalName,
              ComponentIndexType = source_sub_object.ComponentIndexType
            };

            foreach (var sub_object in copy_from_list)
            {
              var componentChildObject = new NsGridChildObject
              {
                Id = ro.Id,
                ObjectType = ro.ObjectType,
                IsDeleted = ro.IsDeleted,
                ComponentIndex = sub_object.ComponentIndex,
                ComponentIndexType = sub_object.ComponentIndexType
              };

              // SubD components are checked again on the new object: an index that no longer
              // resolves, or resolves to a deleted component, marks the child deleted. When the
              // geometry is not a SubD, the continue moves to the next child and this one is not
              // added.
              switch (componentChildObject.ComponentIndex.ComponentIndexType)
              {
                case ComponentIndexType.SubdVertex:
                case ComponentIndexType.SubdEdge:
                case ComponentIndexType.SubdFace:
                {
                  using (var subd = ro.Geometry as SubD)
                  {
                    if (subd == null)
                      continue;

                    var subd_component = subd.ComponentFromComponentIndex(componentChildObject.ComponentIndex);
                    componentChildObject.IsDeleted =
                      subd_component == null ||
                      subd_component.IsDeleted;
                  }
                }
                  break;
              }

              // A child goes into an existing group of the copy that has the same component type
              // when there is one. Otherwise it goes into the new group.
              var sub_object_type = selectionParentItem.NamedSelection.SubObjects.FirstOrDefault(c => c.ComponentIndexType == sub_object.ComponentIndex.ComponentIndexType);
              if (sub_object_type == null)
              {
                componentSubObject.SubObjectChildren.Add(componentChildObject);
              }
              else
              {
                sub_object_type.SubObjectChildren.Add(componentChildObject);
              }
            }


            // The new group is appended even when all its children went into an existing group.
            // Such an empty group gets no row, because CreateChildObjects skips groups without a
            // live child.
            selectionParentItem.NamedSelection.SubObjects.Add(componentSubObject);
            any_copies = true;
          }

          if (any_copies)
          {
            CreateChildObjects(selectionParentItem);
            SetNamedSelectionUserDataOnObject(ro, ref selectionParentItem);
            if (nsParent == null)
              TreeGridCollection.Add(selectionParentItem);
          }
        }
      }
      // Prunes selections whose copy produced no live entries. The warning is printed once per
      // call, not once per object.
      ValidateSelections();
      if (subObjectCopyWarning)
      {
        RhinoApp.WriteLine(Localization.LocalizeString(
          "Named Selection sub object copy not supported by one or more selected object types", 2117));
      }
    }

    /// <summary>
    /// Counts the top-level names that start with the localized word "Selection" and adds one, with
    /// two digits. For example, "Selection 01" and "Selection 02" give "Selection 03".
    /// </summary>
    private string AutoGenerateSelectionName()
    {
      var name_str = Localization.LocalizeString("Selection", 2101);
      var iteration = TreeGridCollection.OfType<NsGridItem>().Count(i =>
        i.NamedSelection.Name.StartsWith(name_str)) + 1;
      return $"{name_str} {iteration:D2}";
    }

    // Since named selections must all have unique names, return a new string with a trailing (n)
    private string AutoGenerateSelectionName(string originalName)
    {
      // An unused name comes back unchanged. Otherwise candidates are tried in this order: "name -
      // Copy", then "name - Copy (2)", "(3)" and so on, each checked against the rows that carry
      // the original name.
      var name_str = originalName;
      var parent_items_deleted = TreeGridCollection.OfType<NsGridItem>().Where(c => c.NamedSelection.Name == originalName).ToList();
      if (!parent_items_deleted.Any())
      {
        return name_str;
      }

      var copyName = Localization.LocalizeString("Copy", 2128);
      var next_available = name_str + " - " + copyName;
      if (parent_items_deleted.Count(c => c.NamedSelection.Name == next_available) == 0)
      {
        return next_available;
      }

      var iteration_appendix = 2;
      while (true)
      {
        next_available = $"{name_str} - {copyName} ({iteration_appendix})";
        if (parent_items_deleted.Count(c => c.NamedSelection.Name == next_available) > 0)
        {
          ++iteration_appendix;
          continue;
        }

        break;
      }

      return next_available;
    }
    /// <summary>
    /// Returns true only for a non-null object whose attributes hold a NamedSelectionsUserData
    /// entry. Callers look that entry up again when they need it.
    /// </summary>
    private static bool HasUserData(RhinoObject ro)
    {
      if (ro == null)
      {
        return false;
      }

      if (!ro.Attributes.HasUserData)
      {
        return false;
      }

      using (var list = ro.Attributes.UserData.Find(typeof(NamedSelectionsUserData)) as NamedSelectionsUserData)
      {
        if (list == null)
          return false;
      }
      return true;
    }
    /// <summary>
    /// True while RhinoApp_Idle is subscribed or running. Every handler checks it so the idle pass
    /// is attached only once.
    /// </summary>
    private bool m_idle;


    /// <summary>
    /// For each modified id, selections that were pruned and still reference the id are restored
    /// first. That way the flag update that follows also covers them. Then every top-level
    /// selection has its deleted flags refreshed from the document and its rows rebuilt. Empty
    /// selections are pruned and the result is saved.
    /// </summary>
    private void ProcessDocumentUpdates()
    {
      var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentRuntimeSerial);
      if (doc == null)
      {
        return;
      }
      foreach (var id in m_modified_objects_list)
      {
        RestoreDeletedParentItems(id);

        foreach (var item in TreeGridCollection)
        {
          if (item is NsGridItem grid_item)
          {
            RemovePortionOfSelection(grid_item, id);
            CreateChildObjects(grid_item);
          }
        }
      }
      ValidateSelections();
      m_modified_objects_list.Clear();
      SaveSelections();
    }

    /// <summary>
    /// The counts come from CreateChildObjects and include only live entries. Empty items are
    /// gathered first and removed afterwards, because removing during the foreach would change the
    /// collection being enumerated. Pruned items are kept in DeletedTreeItems without being marked
    /// deleted.
    /// </summary>
    private void ValidateSelections()
    {
      var empty_items = new List<NsGridItem>();
      foreach (var item in TreeGridCollection)
      {
        if (item is NsGridItem grid_item)
        {
          if (grid_item.NamedSelection.ItemCount == 0)
          {
            empty_items.Add(grid_item);
          }
        }
      }
      foreach (var item in empty_items)
      {
        DeletedTreeItems.Add(item);
        TreeGridCollection.Remove(item);
      }
      if (TreeGridCollection.Any())
      {
        TreeGridCollection.Move(0, 0);
      }
      RefreshCollection();
    }

    /// <summary>
    /// Looks through the pruned items, grouped by name so that only one entry per name is checked
    /// in each pass: the first for standard objects and grips, the last for sub-objects. A match
    /// clears the item's deleted mark. Sub-object children matching the id, or one of the object's
    /// current sub-objects, are marked live again.
    /// </summary>
    private void RestoreDeletedParentItems(Guid id)
    {
      if (!DeletedTreeItems.Any())
        return;
      List<NsGridItem> items_to_restore = new List<NsGridItem>();
      var distinct_deleted_list =
        DeletedTreeItems.ToList().GroupBy(c => c.NamedSelection.Name).Select(c => c.FirstOrDefault()).Where(c =>
          c.NamedSelection.StandardObjectTypes.Exists(i => i.ObjectsMap.Any(j => j.Key == id))).ToList();
      if (distinct_deleted_list.Any())
      {
        foreach (var item in distinct_deleted_list)
        {
          item.NamedSelection.IsDeleted = false;
          items_to_restore.Add(item);
        }
      }
      var sub_object_list = DeletedTreeItems.ToList().GroupBy(c => c.NamedSelection.Name).Select(c => c.LastOrDefault())
        .Where(c => c.NamedSelection.SubObjects.Any()).ToList();
      if (sub_object_list.Any())
      {
        var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentRuntimeSerial);
        RhinoObject[] sub_objects = null;
        // doc comes from the serial and is used without a null check here.
        var ro = doc.Objects.FindId(id);
        if (ro != null)
          sub_objects = ro.GetSubObjects();
        foreach (var item in sub_object_list)
        {
          var no_deleted_subobjects_item = false;
          foreach (var subObject in item.NamedSelection.SubObjects)
          {
            foreach (var child in subObject.SubObjectChildren)
            {
              if (child.Id == id)
              {
                child.IsDeleted = false;
                no_deleted_subobjects_item = true;
              }
              if (sub_objects != null && sub_objects.Where(c => c.Id == child.Id).Any())
              {
                child.IsDeleted = false;
                no_deleted_subobjects_item = true;
              }
            }
          }
          if (no_deleted_subobjects_item)
          {
            item.NamedSelection.IsDeleted = false;
            items_to_restore.Add(item);
          }
        }
      }

      var lists_left = DeletedTreeItems.ToList().GroupBy(c => c.NamedSelection.Name).Select(c => c.FirstOrDefault())
        .Where(c => c.NamedSelection.Grips.GripList.Exists(i => i.Id == id)).ToList();
      foreach (var item in lists_left)
      {
        item.NamedSelection.IsDeleted = false;
        items_to_restore.Add(item);
      }

      // Restored items leave the deleted list and go back near their old row. TreeIndex is clamped
      // to the count, so an index of 5 in a three-row tree inserts at 3, the end.
      foreach (var item in items_to_restore)
      {
        if (DeletedTreeItems.Contains(item))
        {
          DeletedTreeItems.Remove(item);
        }
        if (!TreeGridCollection.Contains(item))
        {
          TreeGridCollection.Insert(Math.Min(item.NamedSelection.TreeIndex, TreeGridCollection.Count), item);
        }
      }
    }
    /// <summary>
    /// Updates deleted flags from the document's current state instead of removing entries, so an
    /// undelete can revive them. A missing or deleted object marks every entry for its id deleted.
    /// Otherwise grips past the current grip count are marked deleted, and sub-objects are
    /// re-checked. Exceptions are reported and swallowed, so flags already changed stay changed.
    /// </summary>
    private void RemovePortionOfSelection(NsGridItem parent, Guid id)
    {
      try
      {
        var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentRuntimeSerial);
        if (doc == null)
        {
          return;
        }
        var ro = doc.Objects.FindId(id);
        // Both a missing object and a deleted one count as purged, so the same flags are set in
        // either case.
        var idIsPurged = ro == null || ro.IsDeleted;

        if (parent == null)
        {
          return;
        }

        if (parent.NamedSelection.StandardObjectTypes != null &&
            parent.NamedSelection.StandardObjectTypes.Any() &&
            parent.NamedSelection.StandardObjectTypes.Any())
        {
          var objects = parent.NamedSelection.StandardObjectTypes.SelectMany(c =>
              c.ObjectsMap.Where(i => i.Key == id))
            .ToList();
          if (objects.Any())
          {
            foreach (var item in objects)
            {
              if (item.Key == id)
                item.Value.IsDeleted = idIsPurged;
            }
          }
        }

        if (parent.NamedSelection.Grips?.GripList != null && parent.NamedSelection.Grips.GripList.Any())
        {
          var grip_list = parent.NamedSelection.Grips.GripList.Where(i => i.Id.Equals(id)).ToList();
          if (grip_list.Any())
          {
            var gripCount = 0;

            // When GetGrips returns null, the count becomes -1 and no grip of this owner is marked
            // deleted.
            if (!idIsPurged)
              gripCount = ro.GetGrips()?.Length ?? -1;
            foreach (var item in grip_list)
            {
              if (idIsPurged)
              {
                item.IsDeleted = true;
              }
              else
              {
                // A grip stays live only while its index is below the owner's grip count: index 7
                // with 6 grips marks it deleted.
                item.IsDeleted = gripCount >= 0 && item.GripIndex >= gripCount;
              }
            }
          }
        }

        if (parent.NamedSelection.SubObjects != null &&
            parent.NamedSelection.SubObjects.Any())
        {
          var sub_objects = ro?.GetSubObjects();
          var listToCheck = parent.NamedSelection.SubObjects.Where(i => i.SubObjectChildren.Exists(c => c.Id.Equals(id))).ToArray();
          if (listToCheck.Any())
          {
            foreach (var item in listToCheck)
            {
              var subObjectList = item.SubObjectChildren.Where(i => i.Id.Equals(id)).ToArray();
              foreach (var subObject in subObjectList)
              {
                if (idIsPurged)
                {
                  subObject.IsDeleted = true;
                }
                else
                {
                  // A sub-object of a live object is first marked live again, and then only SubD
                  // and Brep face indices are re-checked.
                  if (subObject.IsDeleted)
                  {
                    subObject.IsDeleted = false;
                  }
                  switch (subObject.ComponentIndex.ComponentIndexType)
                  {
                    case ComponentIndexType.SubdVertex:
                    case ComponentIndexType.SubdEdge:
                    case ComponentIndexType.SubdFace:
                    {
                      using (var subd = ro.Geometry as SubD)
                      {
                        // Inside the SubD case, continue moves to the next sub-object and leaves
                        // this one marked live.
                        if (subd == null)
                          continue;

                        var subd_component = subd.ComponentFromComponentIndex(subObject.ComponentIndex);
                        subObject.IsDeleted =
                          subd_component == null ||
                          subd_component.IsDeleted;
                      }
                    }
                      break;
                    case ComponentIndexType.BrepFace:
                    {

                      if (sub_objects == null)
                      {
                        subObject.IsDeleted = true;
                      }
                      else
                      {
                        // Face index 4 on an object with 4 sub-objects is past the end, so it is
                        // marked deleted.
                        subObject.IsDeleted = subObject.ComponentIndex.Index >= sub_objects.Length;
                      }
                    }
                      break;
                  }
                }
              }
            }
          }
        }
      }
      catch (Exception e1)
      {
        HostUtils.DebugString("Exception caught during NamedSelectionViewModel RemovePortionOfSelection");
        HostUtils.ExceptionReport(e1);
      }
    }
    /// <summary>
    /// Rebuilds the standard object groups by object type, labelled with each object's short
    /// description. Ids that no longer resolve in the document are dropped.
    /// </summary>
    private void SortStandardObjectsByType(NamedSelection nsParent)
    {
      var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentRuntimeSerial);
      if (doc == null)
      {
        return;
      }

      var object_id_list = nsParent.StandardObjectTypes
        .SelectMany(object_type => object_type.ObjectsMap, (object_type, obj) => obj.Key).ToList();

      nsParent.StandardObjectTypes.Clear();
      foreach (var object_id in object_id_list)
      {
        var ro = doc.Objects.FindId(object_id);
        if (ro == null)
        {
          continue;
        }

        var standardObjectType = nsParent.StandardObjectTypes
          .FirstOrDefault(i => i.ObjectType == ro.ObjectType);
        if (standardObjectType == null)
        {
          var new_object_type = new NsStandardObject
          {
            LocalName = ro.ShortDescription(false),
            ObjectType = ro.ObjectType,
          };
          new_object_type.ObjectsMap.Add(ro.Id, new NsGridChildObject(ro.Id));
          nsParent.StandardObjectTypes.Add(new_object_type);
        }
        else
        {
          standardObjectType.ObjectsMap.Add(ro.Id, new NsGridChildObject(ro.Id));
        }
      }
    }

    /// <summary>
    /// Rebuilds the child rows: one per standard group with a live entry, one for grips if any is
    /// live, and one per sub-object group with a live child. Each row's count, and the parent's
    /// total in ItemCount, include live entries only. For example, a group of 3 with one deleted
    /// plus 2 live grips gives rows of 2 and 2 and a total of 4. A total of 0 lets
    /// ValidateSelections prune the parent.
    /// </summary>
    internal void CreateChildObjects(NsGridItem nsParent)
    {
      nsParent.Children.Clear();
      nsParent.NamedSelection.ItemCount = 0;
      if (nsParent.NamedSelection.StandardObjectTypes.Any())
      {
        foreach (var StandardObject in nsParent.NamedSelection.StandardObjectTypes.Where(c =>
                   c.ObjectsMap.Any(j => !j.Value.IsDeleted)))
        {
          // The child row refers to the same group object as the parent, so a change made through
          // either one is visible in both.
          var copyStd = new List<NsStandardObject> { StandardObject };
          nsParent.Children.Add(new NsGridItem
          {
            NamedSelection = new NamedSelection
            {
              Name = StandardObject.LocalName,
              ItemCount = StandardObject.ObjectsMap.Count(c => !c.Value.IsDeleted),
              StandardObjectTypes = copyStd
            },
          });
          nsParent.NamedSelection.ItemCount += StandardObject.ObjectsMap.Count(c => !c.Value.IsDeleted);
        }
      }

      if (nsParent.NamedSelection.Grips.GripList.Any(c => !c.IsDeleted))
      {
        nsParent.Children.Add(new NsGridItem
        {
          NamedSelection = new NamedSelection
          {
            Name = nsParent.NamedSelection.Grips.LocalName,
            Grips = nsParent.NamedSelection.Grips,
            ItemCount = nsParent.NamedSelection.Grips.GripList.Count(c => !c.IsDeleted)
          },
        });
        nsParent.NamedSelection.ItemCount +=
          nsParent.NamedSelection.Grips.GripList.Count(c => !c.IsDeleted);
      }

      if (nsParent.NamedSelection.SubObjects.Any())
      {
        foreach (var SubObject in nsParent.NamedSelection.SubObjects.Where(c =>
                   c.SubObjectChildren.Any(j => !j.IsDeleted)))
        {
          var copySo = new List<NsSubObject> { SubObject };
          nsParent.Children.Add(new NsGridItem
          {
            NamedSelection = new NamedSelection
            {
              Name = SubObject.LocalName,
              SubObjects = copySo,
              ItemCount = SubObject.SubObjectChildren.Count(c => !c.IsDeleted),
            },
          });
          nsParent.NamedSelection.ItemCount += SubObject.SubObjectChildren.Count(c => !c.IsDeleted);
        }
      }

      RefreshCollection();
    }

    /// <summary>
    /// Clears SelectionLookup so DeleteNamedSelection rebuilds it from the current names, then
    /// raises the change that redraws the tree.
    /// </summary>
    public void RefreshCollection()
    {
      if (!DrawingEnabled)
      {
        return;
      }
      SelectionLookup = null;
      RaisePropertyChanged(nameof(TreeGridCollection));
    }

    /// <summary>
    /// Writes user data whose NamedSelectionObjectId is the object's id at this moment, together
    /// with the distinct ids of every selection referencing the object plus this one.
    /// ProcessAddedObjects later compares the stored id with the object's id to spot copies. Any
    /// old entry is removed and committed before the new one is added.
    /// </summary>
    private void SetNamedSelectionUserDataOnObject(RhinoObject ro, ref NsGridItem nsGridItem)
    {
      var object_runtime_id = ro.Id;

      // Create object to store on user data
      var userData = new NamedSelectionsUserData()
      {
        NamedSelectionObjectId = object_runtime_id
      };

      var referenceContainers = GetNamedSelectionObjectReferences(object_runtime_id);
      referenceContainers.Add(nsGridItem.NamedSelection.Id);
      var containerLists = referenceContainers.Distinct();
      userData.NamedSelectionReferences = containerLists;
      var existing_user_data =
        ro.Attributes.UserData.Find(typeof(NamedSelectionsUserData)) as NamedSelectionsUserData;
      if (existing_user_data != null)
      {
        ro.Attributes.UserData.Remove(existing_user_data);
        ro.CommitChanges();
      }

      ro.Attributes.UserData.Add(userData);
    }
    /// <summary>
    /// Records the selected objects under a name. Empty selections and objects carrying the
    /// "$temp_object$" user-string key are refused. An empty name opens a dialog. A name that
    /// already exists (compared case-insensitively) is appended to or replaced, chosen by the
    /// dialog when interactive or by replaceExisting when scripted. A new name gets a new row whose
    /// TreeIndex records its position.
    /// </summary>
    public void CreateNamedSectionButtonClick(string selectionName, RunMode mode, bool replaceExisting, Control parent = null)
    {
      var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentRuntimeSerial);
      // With serial 0, the active document is used instead of a lookup by serial.
      if (DocumentRuntimeSerial == 0)
      {
        doc = RhinoDoc.ActiveDoc;
      }
      if (doc == null)
        return;

      var objects = doc.Objects.GetObjectList(new ObjectEnumeratorSettings()
      {
        NormalObjects = true,
        IncludeGrips = true,
        ReferenceObjects = true,
        IncludeLights = true
      });

      var selectedObjects = objects.Where(i => i.IsSelected(true) > 0).ToList();


      if (!selectedObjects.Any())
      {
        RhinoApp.WriteLine(Localization.LocalizeString("No selected objects found", 2156));
        return;
      }

      if (selectedObjects.Select(ro => ro.Attributes.GetUserStrings().AllKeys.Where(c => c.Contains("$temp_object$")))
        .Any(strings => strings.Any()))
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Please exit Block Edit before recording selections", 2216));
        return;
      }

      if (string.IsNullOrEmpty(selectionName))
      {
        string auto_selection_name = AutoGenerateSelectionName();

        // With exactly one row selected, that row's name is offered, or its parent's name when it
        // is a child row. Saving then leads to the append or replace prompt.
        if (SelectedRows != null && SelectedRows.Count() == 1 && SelectedItem != null)
        {
          if (SelectedItem is NsGridItem tgi)
          {
            if (tgi.Parent != null)
            {
              if (tgi.Parent is NsGridItem parentTgi)
              {
                auto_selection_name = parentTgi.NamedSelection.Name;
              }
            }
            else
            {
              auto_selection_name = tgi.NamedSelection.Name;
            }
          }
        }
        var strbox = new StringBoxDialog(
          Localization.LocalizeString("Save Named Selection", 2102),
          Localization.LocalizeString("Save named selection as:", 2103), false)
        {
          Value = auto_selection_name
        };

        // Left-aligns the labels of the dialog's first table layout.
        var table_layout = strbox.Controls.OfType<TableLayout>().FirstOrDefault();
        if (table_layout != null)
        {
          foreach (var label in table_layout.Controls.OfType<Label>().ToList())
          {
            label.TextAlignment = TextAlignment.Left;
          }
        }

        if (!strbox.ShowModal(parent ?? RhinoEtoApp.MainWindow))
        {
          return;
        }

        // Confirming an empty value keeps the proposed name.
        if (string.IsNullOrEmpty(strbox.Value))
          strbox.Value = auto_selection_name;

        selectionName = strbox.Value;
      }

      var replaceSelectionDialog = new ReplaceSelectionDialog(selectionName);
      var existingNamedSelectionGridItem = TreeGridCollection.OfType<NsGridItem>().FirstOrDefault(
        c => string.Equals(c.NamedSelection.Name, selectionName,
          StringComparison.InvariantCultureIgnoreCase));
      if (existingNamedSelectionGridItem != null)
      {
        NsDialogResult command_prompt_response;
        if (mode == RunMode.Interactive)
        {
          replaceSelectionDialog.ShowModal(RhinoEtoApp.MainWindow);
          command_prompt_response = replaceSelectionDialog.Result;
        }
        else
        {
          // Scripted runs do not show the dialog: replaceExisting true means Replace, false means
          // Append.
          command_prompt_response = replaceExisting ? NsDialogResult.Replace : NsDialogResult.Append;
        }

        switch (command_prompt_response)
        {
          case NsDialogResult.Cancel:
            return;

          case NsDialogResult.Append:
            AddObjectsToNamedSelection(selectedObjects, ref existingNamedSelectionGridItem);
            CreateChildObjects(existingNamedSelectionGridItem);
            break;

          case NsDialogResult.Replace:
            // Replace empties all three parts of the selection before adding the current objects,
            // so none of the old entries survive.
            existingNamedSelectionGridItem.NamedSelection.StandardObjectTypes.Clear();
            existingNamedSelectionGridItem.NamedSelection.Grips.GripList.Clear();
            existingNamedSelectionGridItem.NamedSelection.SubObjects.Clear();

            AddObjectsToNamedSelection(selectedObjects, ref existingNamedSelectionGridItem);
            CreateChildObjects(existingNamedSelectionGridItem);
            break;
        }
      }
      else
      {

        var namedSelectionGridItem = new NsGridItem
        {
          NamedSelection = new NamedSelection { Name = selectionName },
          Bitmap = Rhino.Resources.Assets.Rhino.Eto.Bitmaps.TryGet(ResourceIds.NamedSelectionsObjectPng)
        };
        AddObjectsToNamedSelection(selectedObjects, ref namedSelectionGridItem);
        CreateChildObjects(namedSelectionGridItem);
        TreeGridCollection.Add(namedSelectionGridItem);
        namedSelectionGridItem.NamedSelection.TreeIndex = TreeGridCollection.IndexOf(namedSelectionGridItem);
      }

      RefreshCollection();
      // Marks the document modified so it counts as changed, and a later save runs
      // BeginSaveDocument, which writes the archive.
      doc.Modified = true;
    }
    /// <summary>
    /// IsSelected(true) returns 1 or 2 for whole-object selection and 3 for sub-object selection.
    /// Grips are stored by owner id and grip index, normal objects are grouped by type and short
    /// description, and sub-objects are grouped by component type. Entries already present are
    /// skipped. Each object that is handled also gets its user data rewritten.
    /// </summary>
    private void AddObjectsToNamedSelection(List<RhinoObject> normalObjects, ref NsGridItem nsGridItem)
    {
      var selectedArray = normalObjects.ToArray();
      for (int i = 0; i < selectedArray.Length; i++)
      {
        var ro = selectedArray[i];
        switch (ro.IsSelected(true))
        {
          case 1:
          case 2:
            if (ro.ObjectType == ObjectType.Grip)
            {
              if (!(ro is GripObject g))
              {
                // An object that is not a GripObject is skipped before its user data is written.
                continue;
              }

              if (nsGridItem.NamedSelection.Grips.GripList.Where(c =>
                      c.Id == g.OwnerId && c.GripIndex == g.Index)
                    .Any(c => c.Id == g.OwnerId && c.GripIndex == g.Index))
              {
                // A grip already stored is skipped. The break exits only the switch, so the grip
                // still gets its user data written below.
                break;
              }

              nsGridItem.NamedSelection.Grips.LocalName = Localization.LocalizeString("Grips", 2180);
              nsGridItem.NamedSelection.Grips.GripList.Add(new NsGridChildObject(g.OwnerId,
                g.Index, g.GetGripType(), g.Id));
            }
            else
            {
              var standardObjectType = nsGridItem.NamedSelection.StandardObjectTypes.FirstOrDefault(
                i => i.ObjectType == ro.ObjectType && i.LocalName == ro.ShortDescription(false));
              if (standardObjectType == null)
              {
                var new_object_type = new NsStandardObject
                {
                  LocalName = ro.ShortDescription(false),
                  ObjectType = ro.ObjectType,
                };
                new_object_type.ObjectsMap.Add(ro.Id, new NsGridChildObject(ro.Id));
                nsGridItem.NamedSelection.StandardObjectTypes.Add(new_object_type);
              }
              else
              {
                if (!standardObjectType.ObjectsMap.ContainsKey(ro.Id))
                {
                  standardObjectType.ObjectsMap.Add(ro.Id, new NsGridChildObject(ro.Id));
                }
              }
            }
            break;

          case 3:
            var selectedSubObjects = ro.GetSelectedSubObjects();

            // With no selected sub-objects, the loop moves to the next object and writes no user
            // data for this one.
            if (selectedSubObjects == null) continue;
            foreach (var selected_sub_object in selectedSubObjects)
            {
              var sub_object_type = nsGridItem.NamedSelection.SubObjects.FirstOrDefault(i =>
                i.ComponentIndexType == selected_sub_object.ComponentIndexType);
              if (sub_object_type == null)
              {
                var subObject = new NsSubObject
                {
                  ComponentIndexType = selected_sub_object.ComponentIndexType,
                  LocalName = selected_sub_object.ComponentIndexType.ToString(),
                };
                subObject.SubObjectChildren.Add(new NsGridChildObject(ro.Id, selected_sub_object));
                nsGridItem.NamedSelection.SubObjects.Add(subObject);
              }
              else
              {
                // A sub-object is a duplicate when the object id, component type and index all
                // match.
                if (!sub_object_type.SubObjectChildren.Where(c =>
                      {
                        if (c.Id == ro.Id)
                        {
                          if (c.ComponentIndex.ComponentIndexType
                              == selected_sub_object.ComponentIndexType)
                          {
                            return c.ComponentIndex.Index
                                   == selected_sub_object.Index;
                          }
                        }

                        return false;
                      }).ToList()
                      .Any())
                {
                  sub_object_type.SubObjectChildren.Add(
                    new NsGridChildObject(ro.Id, selected_sub_object));
                }
              }
            }
            break;

          default:
            break;
        }


        SetNamedSelectionUserDataOnObject(ro, ref nsGridItem);
      }
      SaveSelections();
    }

    /// <summary>
    /// Lists the ids of the selections that reference an object. Standard and grip matches add a
    /// selection once, while sub-object matches add it once per matching child, so ids can repeat.
    /// The caller applies Distinct.
    /// </summary>
    private List<Guid> GetNamedSelectionObjectReferences(Guid objectId)
    {
      var reference_ids = new List<Guid>();
      foreach (var item in TreeGridCollection.OfType<NsGridItem>())
      {
        if (item.NamedSelection.StandardObjectTypes.Any(p => p.ObjectsMap.ContainsKey(objectId)))
        {
          reference_ids.Add(item.NamedSelection.Id);
          continue;
        }
        if (item.NamedSelection.Grips.GripList.Any(grip => grip.Id == objectId))
        {
          reference_ids.Add(item.NamedSelection.Id);
          continue;
        }

        foreach (var sub_object in item.NamedSelection.SubObjects)
        {
          foreach (var child in sub_object.SubObjectChildren.Where(sso => sso.Id == objectId))
          {
            reference_ids.Add(item.NamedSelection.Id);
          }
        }
      }
      return reference_ids;
    }
    /// <summary>
    /// The selected items are copied first, because removing rows can change the view's selection.
    /// A top-level row is marked deleted and removed. A child row removes its part from the parent:
    /// sub-object children and grips are marked deleted, standard groups are dropped. A parent left
    /// with no child rows is removed. Removed rows do not go to DeletedTreeItems, so
    /// RestoreDeletedParentItems cannot bring them back.
    /// </summary>
    public void DeleteNamedSelectionButtonClick()
    {
      if (SelectedItems == null) return;
      var list = new List<object>();
      list.AddRange(SelectedItems);
      if (!list.Any()) return;

      var sel_doc = RhinoDoc.FromRuntimeSerialNumber(DocumentRuntimeSerial);
      if (sel_doc == null)
      {
        return;
      }
      sel_doc.UndoRecordingEnabled = true;
      // The work is wrapped in an undo record on the document, under the localized record name.
      using (var custom_undo = new RhinoDocUndoRecord(sel_doc, Localization.LocalizeString("Named Selection Delete", 2633)))
      {

        TreeGridUndoList.Add(TreeGridCollection);

        foreach (var item in list)
        {
          if (item is NsGridItem tgi)
          {
            if (tgi.Parent == null)
            {
              tgi.NamedSelection.IsDeleted = true;
              TreeGridCollection.Remove(tgi);
            }
            else
            {
              var parent = tgi.Parent as NsGridItem;
              // A child is matched by reference or by its row name, which is the group's local
              // name.
              var removeChild = parent?.Children.FirstOrDefault(i => i.Equals(tgi) ||
                (i is NsGridItem c && c.NamedSelection.Name == tgi.NamedSelection.Name));

              if (removeChild != null)
              {
                if (!(removeChild is NsGridItem ns)) continue;
                ns.NamedSelection.IsDeleted = true;
                if (ns.NamedSelection.SubObjects.Any())
                {
                  foreach (var subObject in ns.NamedSelection.SubObjects.ToList())
                  {
                    foreach (var child in subObject.SubObjectChildren)
                    {
                      child.IsDeleted = true;
                    }
                    parent.NamedSelection.SubObjects.Remove(subObject);
                  }
                }

                if (ns.NamedSelection.StandardObjectTypes.Any())
                {
                  foreach (var standardObject in ns.NamedSelection.StandardObjectTypes.ToList())
                  {
                    parent.NamedSelection.StandardObjectTypes.Remove(standardObject);
                  }
                }

                if (ns.NamedSelection.Grips.GripList.Any())
                {
                  // The child row shares the parent's Grips, so both lists are the same. Iterating
                  // over a ToList copy allows the removes from that same list.
                  foreach (var gripObject in ns.NamedSelection.Grips.GripList.ToList())
                  {
                    gripObject.IsDeleted = true;
                    parent.NamedSelection.Grips.GripList.Remove(gripObject);
                  }
                }

                parent.Children.Remove(removeChild);
              }

              CreateChildObjects(parent);
              if (parent?.Children.Count == 0)
              {
                parent.NamedSelection.IsDeleted = true;
                TreeGridCollection.Remove(parent);
              }
            }
          }
        }

        if (TreeGridCollection.Any())
        {
          RefreshCollection();
          TreeGridCollection.Move(0, 0);
        }

        SaveSelections();
      }

      RefreshCollection();

    }



    /// <summary>
    /// A cache from lower-cased name to every top-level row with that name. RefreshCollection sets
    /// it to null.
    /// </summary>
    public System.Collections.Generic.Dictionary<string, List<NsGridItem>> SelectionLookup;
    private void BuildSelectionLookup()
    {
      SelectionLookup = TreeGridCollection
        .OfType<NsGridItem>()
        .GroupBy(c => c.NamedSelection.Name.ToLowerInvariant())
        .ToDictionary(g => g.Key, g => g.ToList());
    }
    /// <summary>
    /// The cache is rebuilt when it is missing or lacks the key, so a name added since the last
    /// build is still found. Every top-level row with that name, in any case, is removed, so
    /// "Walls" and "walls" are both removed and "(2)" is printed. The rows are neither marked
    /// deleted nor kept for restoring.
    /// </summary>
    public void DeleteNamedSelection(string selectionName)
    {
      string key = selectionName.ToLowerInvariant();
      if (SelectionLookup == null || !SelectionLookup.ContainsKey(key))
      {
        BuildSelectionLookup();
      }

      if (!SelectionLookup.TryGetValue(key, out var matches))
      {
        return;
      }

      foreach (var item in matches)
      {
        TreeGridCollection.Remove(item);
      }

      SelectionLookup.Remove(key);

      string named_selections_removed = Localization.LocalizeString("selections were removed", 2157);
      RhinoApp.WriteLine($"({matches.Count}) {named_selections_removed}");
      RefreshCollection();
    }


    /// <summary>
    /// Gathers the selected rows into one temporary NamedSelection. Expandable rows contribute all
    /// of their parts. A child row contributes the part named like the row, checking standard
    /// groups, then grips, then sub-objects. The result is selected directly when SelectInPlace is
    /// set; otherwise the current selection is cleared and the selecting commands run by English
    /// name. Every set of SelectedRows calls this method.
    /// </summary>
    public void SelectNamedSelectionButtonClick()
    {
      if (SelectedItems == null) return;
      var objectOnlySelectionSetCmd = global::Commands.Commands.TestCommands.TestSelectNamedSelectionSet.Instance;
      var selectNamedCmd = global::Commands.Commands.SelNamedSelection.Instance;

      var selectedNamedSelection = new NamedSelection();
      foreach (var item in SelectedItems)
      {
        if (item is NsGridItem ns_grid_item)
        {
          if (ns_grid_item.Expandable)
          {
            selectedNamedSelection.StandardObjectTypes.AddRange(ns_grid_item.NamedSelection.StandardObjectTypes);
            selectedNamedSelection.Grips.GripList.AddRange(ns_grid_item.NamedSelection.Grips.GripList);
            selectedNamedSelection.SubObjects.AddRange(ns_grid_item.NamedSelection.SubObjects);
            continue;
          }

          if (ns_grid_item.Parent is NsGridItem)
          {
            var so_list = ns_grid_item.NamedSelection.StandardObjectTypes
              .Where(i => i.LocalName.Equals(ns_grid_item.NamedSelection.Name))
              .ToArray();
            if (so_list.Any())
            {
              selectedNamedSelection.StandardObjectTypes.AddRange(so_list);
              continue;
            }
            if (ns_grid_item.NamedSelection.Grips.GripList.Any())
            {
              selectedNamedSelection.Grips.GripList.AddRange(ns_grid_item.NamedSelection.Grips.GripList);
              continue;
            }

            var subObjectList = ns_grid_item.NamedSelection.SubObjects
              .Where(i => i.LocalName.Equals(ns_grid_item.NamedSelection.Name))
              .ToArray();
            if (subObjectList.Any())
            {
              selectedNamedSelection.SubObjects.AddRange(subObjectList);
              continue;
            }
          }
        }
      }

      var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentRuntimeSerial);
      if (SelectInPlace)
      {
        SelectItemInPlace(doc, selectedNamedSelection);
        return;
      }

      // Inside a running command, clearing goes through the -_SelNone script. Otherwise it goes
      // straight through UnselectAll.
      if (RhinoApp.InCommand() >= 1)
      {
        RhinoApp.RunScript("-_SelNone", false);
      }
      else
        doc?.Objects?.UnselectAll();

      //Do our selecting
      doc?.Views?.Redraw();
      // Grip entries go to the test command, and then every part goes to SelNamedSelection. A
      // script is run again when a command is still active after the first run.
      if (selectedNamedSelection.Grips.GripList.Any())
      {
        objectOnlySelectionSetCmd.SelectionSetItem = selectedNamedSelection;
        RhinoApp.RunScript(objectOnlySelectionSetCmd.EnglishName, false);
        if (RhinoApp.InCommand() >= 1)
        {
          RhinoApp.RunScript(objectOnlySelectionSetCmd.EnglishName, false);
        }
      }

      selectNamedCmd.SelectionSetItem = selectedNamedSelection;
      RhinoApp.RunScript(selectNamedCmd.EnglishName, false);
      if (RhinoApp.InCommand() >= 1)
      {
        RhinoApp.RunScript(selectNamedCmd.EnglishName, false);
      }
    }
    public bool SelectInPlace { get; set; }
    /// <summary>
    /// Works without running commands. For each live grip, the owner's grips are turned on and the
    /// grip is selected if its index is in range, so index 9 with 8 grips is skipped. Standard
    /// objects are selected by id without checking their deleted flags, and live sub-objects are
    /// selected by component index.
    /// </summary>
    private static void SelectItemInPlace(RhinoDoc doc, NamedSelection item)
    {
      if (doc == null)
        return;

      doc.Objects.UnselectAll();
      foreach (var grip in item.Grips.GripList.Where(g => !g.IsDeleted))
      {
        var ro = doc.Objects.Find(grip.Id);
        if (ro != null)
        {
          ro.GripsOn = true;
          var grips = ro.GetGrips();
          if (grips != null && grip.GripIndex >= 0 && grip.GripIndex < grips.Length)
          {
            grips[grip.GripIndex].Select(true);
          }
        }
      }
      doc.Objects.Select(
        item.StandardObjectTypes.SelectMany(so =>
          so.ObjectsMap.Select(o =>
            o.Key)));
      foreach (var child in item.SubObjects.SelectMany(so => so.SubObjectChildren).Where(c => !c.IsDeleted))
      {
        var found_object = doc.Objects.Find(child.Id);
        if (found_object != null)
        {
          found_object.SelectSubObject(child.ComponentIndex, true, true);
        }
      }
      doc.Views.Redraw();
    }
    /// <summary>
    /// Renames every top-level row whose name matches, ignoring case, and prints how many were
    /// renamed. Child row labels are not changed.
    /// </summary>
    public void RenamedNamedSelection(string existingName, string newName)
    {
      if (!TreeGridCollection.Any())
      {
        return;
      }

      var parents = TreeGridCollection.OfType<NsGridItem>()
        .Where(c => c.NamedSelection.Name.ToLowerInvariant().Equals(existingName.ToLowerInvariant()))
        .ToList();
      foreach (var parent in parents)
      {
        parent.NamedSelection.Name = newName;
      }

      RefreshCollection();
      string named_selections_renamed = Localization.LocalizeString("named selections were renamed", 2158);
      RhinoApp.WriteLine($"({parents.Count}) {named_selections_renamed}");
    }

    /// <summary>
    /// A plain name selects matching top-level rows by their index among the NsGridItems.
    /// SelectedItems is set before SelectedRows because the SelectedRows setter selects the objects
    /// from SelectedItems right away. A "parent::child" path uses the first and last segments, so
    /// "A::B::C" looks for part C inside every selection named A. A path ending in "::" returns
    /// without selecting.
    /// </summary>
    public void SelectNamedSelections(string selectionName)
    {
      if (!selectionName.Contains("::"))
      {
        var parents = TreeGridCollection.OfType<NsGridItem>().Where(c =>
            c.NamedSelection.Name.ToLowerInvariant().Equals(selectionName.ToLowerInvariant()))
          .ToList();
        var selected_rows = parents.Select(ns => TreeGridCollection.OfType<NsGridItem>().ToList().IndexOf(ns))
          .Where(index => index >= 0).ToList();
        if (!selected_rows.Any())
          return;

        SelectedItems = parents;
        SelectedRows = selected_rows;
        string named_selections_selected = Localization.LocalizeString("named selections were selected", 2159);
        RhinoApp.WriteLine($"({selected_rows.Count}) {named_selections_selected}");
        return;
      }

      var selection_stack = selectionName.Split(new string[] { "::" }, StringSplitOptions.None);
      if (!selection_stack.Any())
        return;

      var parent_selection = selection_stack.FirstOrDefault();
      var parent_items =
        TreeGridCollection.OfType<NsGridItem>().Where(
          c =>
            c.NamedSelection.Name.ToLowerInvariant().Equals(parent_selection?.ToLowerInvariant()));
      var child_selection = selection_stack.LastOrDefault();
      if (string.IsNullOrEmpty(child_selection)) return;

      var temp_grid_item = new NsGridItem
      {
        NamedSelection = new NamedSelection()
      };

      foreach (var parent_item in parent_items)
      {
        var std_objects = parent_item.NamedSelection.StandardObjectTypes.Where(c => string.Equals(c.LocalName, child_selection, StringComparison.InvariantCultureIgnoreCase)).ToList();
        if (std_objects.Any())
        {
          // Guards against a null part list before adding matches from the parents.
          if (temp_grid_item.NamedSelection.StandardObjectTypes == null)
            temp_grid_item.NamedSelection.StandardObjectTypes = new List<NsStandardObject>();
          temp_grid_item.NamedSelection.StandardObjectTypes.AddRange(std_objects);
        }
        if (string.Equals(parent_item.NamedSelection.Grips.LocalName, child_selection, StringComparison.InvariantCultureIgnoreCase))
        {
          temp_grid_item.NamedSelection.Grips.GripList.AddRange(parent_item.NamedSelection.Grips.GripList);
        }

        var sub_objects_list = parent_item.NamedSelection.SubObjects.Where(c => string.Equals(c.LocalName, child_selection, StringComparison.InvariantCultureIgnoreCase)).ToList();
        if (sub_objects_list.Any())
        {
          if (temp_grid_item.NamedSelection.SubObjects == null)
            temp_grid_item.NamedSelection.SubObjects = new List<NsSubObject>();
          temp_grid_item.NamedSelection.SubObjects.AddRange(sub_objects_list);
        }
      }


      var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentRuntimeSerial);
      doc?.Objects?.UnselectAll();
      if (doc == null) { } else
        doc.Views?.Redraw();
      // Grip entries go to the test command first, and then the combined selection is run through
      // SelNamedSelection.
      if (temp_grid_item.NamedSelection.Grips.GripList.Any())
      {
        global::Commands.Commands.TestCommands.TestSelectNamedSelectionSet.Instance.SelectionSetItem = temp_grid_item.NamedSelection;
        RhinoApp.RunScript(global::Commands.Commands.TestCommands.TestSelectNamedSelectionSet.Instance.EnglishName, false);
      }
      global::Commands.Commands.SelNamedSelection.Instance.SelectionSetItem = temp_grid_item.NamedSelection;
      RhinoApp.RunScript(global::Commands.Commands.SelNamedSelection.Instance.EnglishName, false);
    }

    private IEnumerable<object> m_selected_items;
    public IEnumerable<object> SelectedItems
    {
      get => m_selected_items;
      set
      {
        m_selected_items = value;
      }
    }

    private IEnumerable<int> m_selected_rows;
    /// <summary>
    /// Setting this from the view also selects the matching objects in the document, because the
    /// setter calls SelectNamedSelectionButtonClick. The getter is private.
    /// </summary>
    public IEnumerable<int> SelectedRows
    {
      private get => m_selected_rows;
      set
      {
        m_selected_rows = value;
        SelectNamedSelectionButtonClick();
      }
    }

    private object m_selected_item;
    public object SelectedItem
    {
      get => m_selected_item;
      // Raises a change so the view can update when the selected row changes.
      set => SetProperty(value, ref m_selected_item, nameof(SelectedItem));
    }

    /// <summary>
    /// Only top-level rows have names that can be edited, because a child row's name comes from its
    /// group label.
    /// </summary>
    public bool NameEditable
    {
      get
      {
        if (SelectedItem == null)
          return false;
        if (!(SelectedItem is NsGridItem tgi))
          return false;
        return tgi.Parent == null;
      }
    }

    /// <summary>
    /// Admits only the types SaveSelections writes, so a document's archive makes no other type.
    /// </summary>
    private sealed class NamedSelectionsBinder : SerializationBinder
    {
      /// <summary>
      /// The types allowed in an archive, matched by full name: the selection graph, its
      /// collections and the Rhino value types it contains.
      /// </summary>
      private static readonly Type[] g_types =
      {
        typeof(List<NamedSelection>), typeof(NamedSelection), typeof(List<NsStandardObject>), typeof(NsStandardObject),
        typeof(List<NsSubObject>), typeof(NsSubObject), typeof(NsGripObject), typeof(List<NsGridChildObject>), typeof(NsGridChildObject),
        typeof(Guid), typeof(ObjectType), typeof(ComponentIndexType), typeof(ComponentIndex), typeof(GripObjectExtensions.GripType)
      };

      /// <summary>
      /// Looks the type up by full name in the allowed list first, and otherwise resolves it by
      /// name and assembly. A result outside the list, including null when nothing resolves, throws
      /// SerializationException, so Deserialize stops before creating that type.
      /// </summary>
      public override Type BindToType(string assemblyName, string typeName)
      {
        var type = g_types.FirstOrDefault(t => t.FullName == typeName) ?? Type.GetType(typeName + ", " + assemblyName, false);
        if (!g_types.Contains(type))
          throw new SerializationException($"Type {typeName} is not permitted.");
        return type;
      }
    }
  }
}
