/*
 * Builds the right-click navigation actions for an audit entry, and runs them when the user picks
 * one. GetActions chooses menu items first by render-content kind and then by model component
 * type, and each item wraps a deferred lambda that opens a panel or selects objects in the
 * document. The selection actions all funnel through SelectAll, which first clears the objects a
 * previous menu action selected and then records the new set on the optional view model, so
 * repeated menu use replaces the earlier selection instead of adding to it. Texture and
 * embedded-file actions search the render-content trees for top-level materials and environments
 * whose subtree matches, then either select objects that use those materials or open the matching
 * panel. Results are reported on the Rhino command line rather than returned.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands.Audit3dmFile;

/// <summary>
/// Defines and executes "take me there" navigation for an <see cref="AuditEntry"/>. Examples are opening the
/// Materials panel or highlighting a layer, group or block.
///
/// Actions are resolved at context-menu time against the audited document, so only actions that can actually
/// do something are offered.
/// </summary>
public static partial class AuditEntryReveal
{
  // Block manager panel ID, opened via Panels.OpenPanel.
  private static readonly Guid s_blockManagerPanelId = new("6B6FFD64-C279-4B45-9959-E7E5A8EEF806");

  /// <summary>The tailored menu actions for an entry, in menu order. Empty when there is nothing actionable.
  /// <paramref name="viewModel"/> is optional and records the selections made from the menu.</summary>
  public static IList<RevealAction> GetActions(AuditEntry entry, RhinoDoc doc, AuditViewModel viewModel = null)
  {
    // The list is returned even when empty, so callers can use its count as the "anything to
    // offer" test without a null check.
    List<RevealAction> actions = new();
    if (entry == null || doc == null)
    {
      return actions;
    }

    // Render materials and environments get a Rhino panel action first (they are not selectable objects/layers).
    switch (entry.RenderContentKind)
    {
      // Each render-content case returns straight away, so an entry with a render-content kind
      // never reaches the model-component switch below, whatever its component type.
      case RenderContentKind.Material:
        actions.Add(new RevealAction(Localization.LocalizeString("Open Materials Panel", 1722), () => OpenPanelForEntry(PanelIds.Materials, entry), true));
        actions.Add(BuildSelectObjectsUsingMaterialAction(entry.Id, DisplayName(entry), doc, viewModel));
        return actions;
      case RenderContentKind.Environment:
        actions.Add(new RevealAction(Localization.LocalizeString("Open Environment Panel", 3516), () => OpenPanelForEntry(PanelIds.Environment, entry), true));
        return actions;
      case RenderContentKind.Texture:
        actions.Add(new RevealAction(Localization.LocalizeString("Open Texture Panel", 3517), () => OpenPanelForEntry(PanelIds.Texture, entry), true));
        // Texture entries get three items in this order: the panel, then selecting objects through
        // the materials that contain the texture, then jumping to the containing material or
        // environment.
        actions.Add(BuildSelectObjectsUsingTextureAction(entry, doc, viewModel));
        actions.Add(BuildTraceTextureToSourceAction(entry, doc, viewModel));
        return actions;
    }

    // Cases that break, rather than return, fall through to the shared return at the end; a branch
    // may add nothing, so the list can still be empty.
    switch (entry.ModelComponentType)
    {
      case ModelComponentType.Layer:
        actions.Add(BuildRevealLayerAction(entry, doc));
        break;
      case ModelComponentType.Group:
        actions.Add(BuildSelectByGroupAction(entry, doc, viewModel));
        break;
      case ModelComponentType.InstanceDefinition:
        // Unlike the other panel items, this one opens the panel directly instead of through
        // OpenPanelForEntry, so nothing is written to the command line.
        actions.Add(new RevealAction(Localization.LocalizeString("Open Block Manager", 3518), () => Panels.OpenPanel(s_blockManagerPanelId, true), true));
        actions.Add(BuildSelectInstancesAction(entry, doc, viewModel));
        break;
      case ModelComponentType.DimStyle:
        actions.Add(BuildSelectByDimStyleAction(entry, doc, viewModel));
        break;
      case ModelComponentType.LinePattern:
        actions.Add(new RevealAction(Localization.LocalizeString("Open Linetypes Panel", 3519),
          () => Panels.OpenPanel(Rhino.UI.DialogPanels.LinetypesCommandPanel.PanelId, true), true));
        actions.Add(BuildSelectByLinetypeAction(entry, doc, viewModel));
        break;
      case ModelComponentType.HatchPattern:
        actions.Add(BuildSelectByHatchPatternAction(entry, doc, viewModel));
        break;
      case ModelComponentType.Material:
        actions.Add(new RevealAction(Localization.LocalizeString("Open Materials Panel", 3520), () => OpenPanelForEntry(PanelIds.Materials, entry), true));
        actions.Add(BuildSelectObjectsUsingLegacyMaterialAction(entry, doc, viewModel));
        break;
      case ModelComponentType.EmbeddedFile:
        // BuildEmbeddedFileActions is a lazy iterator, and this loop is what runs it, so its
        // file-name check happens at menu-build time, not when an item is clicked.
        foreach (RevealAction embedded in BuildEmbeddedFileActions(entry, doc, viewModel))
        {
          actions.Add(embedded);
        }
        break;
      case ModelComponentType.RenderLight:
        actions.Add(new RevealAction(Localization.LocalizeString("Open Light Manager", 3521), () => OpenPanelForEntry(PanelIds.LightManager, entry), true));
        // A light is offered as a selectable item only when an object with the entry's id exists;
        // otherwise only the Light Manager item remains.
        RhinoObject lightObj = doc.Objects.FindId(entry.Id);
        if (lightObj != null)
        {
          // The last argument carries the object's current selectability, whereas every other item
          // passes true.
          actions.Add(new RevealAction(Localization.LocalizeString("Select Light in Rhino", 3522), () => SelectObject(entry, doc, viewModel),
            lightObj.IsSelectable(true, true, false, false)));
        }
        break;
      case ModelComponentType.Markup:
        actions.Add(new RevealAction(Localization.LocalizeString("Open Markups Panel", 3523), () => OpenPanelForEntry(Rhino.UI.DialogPanels.MarkupsPanel.Id, entry), true));
        break;
      default:
        // Fallback for plain objects: both the entry flag and a live object lookup must pass,
        // otherwise no item is added for this entry.
        RhinoObject directObject = doc.Objects.FindId(entry.Id);
        if (entry.IsSelectableInRhino && directObject != null)
        {
          actions.Add(new RevealAction(Localization.LocalizeString("Select Object in Rhino", 3524), () => SelectObject(entry, doc, viewModel),
            directObject.IsSelectable(true, true, false, false)));
        }
        break;
    }

    return actions;
  }

  /// <summary>True when there is at least one actionable menu item for the entry (drives whether the context menu shows the nav items at all).</summary>
  public static bool CanReveal(AuditEntry entry, RhinoDoc doc)
  {
    // Builds the full action list without a view model purely to count it, so the answer follows
    // exactly the same branching as the menu.
    return GetActions(entry, doc).Count > 0;
  }

  /// <summary>
  /// Zooming needs an object with geometry and a valid bounding box; for an id that is not a
  /// document object, such as a layer or material entry, FindId returns null and the answer is
  /// false.
  /// </summary>
  public static bool CanZoom(AuditEntry entry, RhinoDoc doc)
  {
    if (entry == null || doc == null)
    {
      return false;
    }

    RhinoObject obj = doc.Objects.FindId(entry.Id);
    return obj?.Geometry != null && obj.Geometry.GetBoundingBox(true).IsValid;
  }

  /// <summary>Zooms all viewports to the object's bounding box. No-op unless <see cref="CanZoom"/> is true.</summary>
  public static void ZoomTo(AuditEntry entry, RhinoDoc doc, AuditViewModel viewModel = null)
  {
    // The CanZoom guard is what makes the later obj.Geometry dereference and the FindId result
    // non-null.
    if (!CanZoom(entry, doc))
    {
      return;
    }

    RhinoObject obj = doc.Objects.FindId(entry.Id);
    // Only a hidden object stops the zoom here; a locked object gets the console notice, but
    // selection and zoom still go ahead.
    WarnIfHiddenOrLocked(obj);
    if (!obj.Visible)
    {
      return;
    }

    // The order matters: the previous menu selection is cleared before this object is selected,
    // and the new id is recorded afterwards, so the next menu action knows what to undo.
    DeselectPreviousMenuSelection(viewModel, doc);
    _ = doc.Objects.Select(obj.Id, true);
    RecordMenuSelection(viewModel, new[] { obj!.Id });

    BoundingBox bbox = obj.Geometry.GetBoundingBox(true);
    Point3d center = bbox.Center;
    // Each view is first re-targeted at the box centre and then fitted to the box, and every view
    // is redrawn, not just the active one.
    foreach (Rhino.Display.RhinoView view in doc.Views)
    {
      view.ActiveViewport.SetCameraTarget(center, true);
      view.ActiveViewport.ZoomBoundingBox(bbox);
      view.Redraw();
    }

    RhinoApp.WriteLine(Localization.LocalizeString("Zoomed all viewports to object {0}", 3525), entry.Id);
  }

  /// <summary>
  /// Only ids recorded by earlier menu actions are deselected; objects the user selected by other
  /// means stay selected. Ids whose objects no longer exist are skipped.
  /// </summary>
  private static void DeselectPreviousMenuSelection(AuditViewModel viewModel, RhinoDoc doc)
  {
    if (viewModel == null)
    {
      return;
    }

    foreach (Guid oldId in viewModel.LastRhinoSelectedIds)
    {
      RhinoObject oldObj = doc.Objects.FindId(oldId);
      if (oldObj != null)
      {
        _ = doc.Objects.Select(oldObj.Id, false);
      }
    }
  }

  /// <summary>
  /// Replaces the recorded set. A null view model turns both this and the deselect step into
  /// no-ops, so selections then simply accumulate.
  /// </summary>
  private static void RecordMenuSelection(AuditViewModel viewModel, IEnumerable<Guid> ids)
  {
    viewModel?.SetLastRhinoSelectedIds(ids);
  }

  // Selects the directly selectable Rhino object for the entry (object path only — materials/environments use panels).
  private static void SelectObject(AuditEntry entry, RhinoDoc doc, AuditViewModel viewModel = null)
  {
    // The object is looked up again at click time, because the document may have changed since the
    // menu was built.
    RhinoObject obj = doc.Objects.FindId(entry.Id);
    if (obj == null)
    {
      RhinoApp.WriteLine(Localization.LocalizeString("No object found with Id: {0}", 3864), entry.Id);
      return;
    }

    // Here, unlike ZoomTo, either a hidden or a locked object stops the selection after the notice
    // is printed.
    if (WarnIfHiddenOrLocked(obj))
    {
      return;
    }

    DeselectPreviousMenuSelection(viewModel, doc);
    _ = doc.Objects.Select(obj.Id, true);
    RecordMenuSelection(viewModel, new[] { obj!.Id });

    foreach (Rhino.Display.RhinoView view in doc.Views)
    {
      view.Redraw();
    }

    RhinoApp.WriteLine(Localization.LocalizeString("Selected object with Id: {0}", 3865), entry.Id);
  }

  /// <summary>Rhino cannot select hidden or locked objects. Prints a console
  /// notice instead of a silent no-op and returns true when the selection is not possible.</summary>
  private static bool WarnIfHiddenOrLocked(RhinoObject obj)
  {
    // A null object counts as "not blocked"; callers that need an object check for null
    // themselves.
    if (obj == null)
    {
      return false;
    }

    // Visibility is checked before selectability, so a hidden object that is also locked is
    // reported only as hidden.
    if (!obj.Visible)
    {
      RhinoApp.WriteLine(Localization.LocalizeString("Object {0} is hidden and cannot be selected.", 3893), obj.Id);
      return true;
    }

    if (!obj.IsSelectable(true, true, false, false))
    {
      RhinoApp.WriteLine(Localization.LocalizeString("Object {0} is locked and cannot be selected.", 3894), obj.Id);
      return true;
    }

    return false;
  }

  /// <summary>
  /// Panel opening plus a console line naming the entry; DisplayName substitutes the id when the
  /// entry has no name.
  /// </summary>
  private static void OpenPanelForEntry(Guid panelId, AuditEntry entry)
  {
    Panels.OpenPanel(panelId, true);
    RhinoApp.WriteLine(Localization.LocalizeString("Opened panel for: {0} ({1})", 3866), DisplayName(entry), entry.Id);
  }

  private static RevealAction BuildRevealLayerAction(AuditEntry entry, RhinoDoc doc)
  {
    return new RevealAction(Localization.LocalizeString("Show Layer in Layers Panel", 3867), () =>
    {
      // The index is resolved when the item is clicked, not when the menu is built, so it reflects
      // the document at that moment.
      int layerIndex = ResolveLayerIndex(entry, doc);
      // Bring the Layers panel forward and select the layer row.
      Panels.OpenPanel(PanelIds.Layers, true);
      // The panel is opened even when the layer cannot be resolved; only the row selection and the
      // success message depend on the index.
      if (layerIndex >= 0)
      {
        _ = doc.Layers.Select(new[] { layerIndex }, true);
        // The message prefers the layer's full path, then the entry name, then the id, for example
        // a child layer "Walls" under "Building" prints its full nested path rather than just
        // "Walls".
        string layerPath = doc.Layers.FindIndex(layerIndex)?.FullPath ?? entry.Name ?? entry.Id.ToString();
        RhinoApp.WriteLine(Localization.LocalizeString("Highlighted layer: {0}", 3868), layerPath);
      }
      else
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Could not resolve layer for entry: {0}", 3869), entry.Id);
      }
    }, true);
  }

  /// <summary>
  /// The entry's stored index wins when it is zero or more; otherwise the layer is found by id, and
  /// -1 means neither worked.
  /// </summary>
  private static int ResolveLayerIndex(AuditEntry entry, RhinoDoc doc)
  {
    if (entry.LayerIndex >= 0)
    {
      return entry.LayerIndex;
    }

    Layer layer = doc.Layers.FindId(entry.Id);
    return layer?.Index ?? -1;
  }

  private static RevealAction BuildSelectByGroupAction(AuditEntry entry, RhinoDoc doc, AuditViewModel viewModel = null)
  {
    return new RevealAction(Localization.LocalizeString("Select all objects in group", 3870), () =>
    {
      Group group = doc.Groups.FindId(entry.Id);
      if (group == null)
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Could not resolve group for entry: {0}", 3871), entry.Id);
        return;
      }

      // A null result from the group lookup is treated as an empty group, so the action still
      // clears the old menu selection and reports zero.
      RhinoObject[] members = doc.Objects.FindByGroup(group.Index) ?? Array.Empty<RhinoObject>();
      int selected = SelectAll(doc, members, viewModel);
      RhinoApp.WriteLine(Localization.LocalizeString("Selected {0} object(s) in group {1}", 3872), selected, DisplayName(entry));
    }, true);
  }

  private static RevealAction BuildSelectInstancesAction(AuditEntry entry, RhinoDoc doc, AuditViewModel viewModel = null)
  {
    return new RevealAction(Localization.LocalizeString("Select all instances of this block", 3873), () =>
    {
      InstanceDefinition definition = doc.InstanceDefinitions.FindId(entry.Id);
      if (definition == null)
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Could not resolve block definition for entry: {0}", 3874), entry.Id);
        return;
      }

      InstanceObject[] instances = definition.GetReferences(1) ?? Array.Empty<InstanceObject>();
      int selected = SelectAll(doc, instances, viewModel);
      RhinoApp.WriteLine(Localization.LocalizeString("Selected {0} instance(s) of block {1}", 3875), selected, DisplayName(entry));
    }, true);
  }

  private static RevealAction BuildSelectByDimStyleAction(AuditEntry entry, RhinoDoc doc, AuditViewModel viewModel = null)
  {
    return new RevealAction(Localization.LocalizeString("Select all objects using this dimension style", 3876), () =>
    {
      // Matches annotations by the style id stored on their geometry against the entry id; objects
      // whose annotation geometry is null are skipped.
      RhinoObject[] dims = doc.Objects.GetObjectsByType<AnnotationObjectBase>()
        .Where(a => a?.AnnotationGeometry != null && a.AnnotationGeometry.DimensionStyleId == entry.Id)
        .Cast<RhinoObject>()
        .ToArray();
      int selected = SelectAll(doc, dims, viewModel);
      RhinoApp.WriteLine(Localization.LocalizeString("Selected {0} object(s) using dimension style {1}", 3877), selected, DisplayName(entry));
    }, true);
  }

  private static RevealAction BuildSelectByLinetypeAction(AuditEntry entry, RhinoDoc doc, AuditViewModel viewModel = null)
  {
    return new RevealAction(Localization.LocalizeString("Select all objects using this line pattern", 3878), () =>
    {
      Linetype linetype = doc.Linetypes.FindId(entry.Id);
      if (linetype == null)
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Could not resolve line pattern for entry: {0}", 3879), entry.Id);
        return;
      }

      // Only objects whose linetype source is "from object" and whose own index matches are
      // counted, so objects that take this line pattern from their layer are not selected.
      int idx = linetype.LinetypeIndex;
      RhinoObject[] linetypeUsers = doc.Objects
        .Where(o => o?.Attributes != null
          && o.Attributes.LinetypeSource == ObjectLinetypeSource.LinetypeFromObject
          && o.Attributes.LinetypeIndex == idx)
        .ToArray();
      int selected = SelectAll(doc, linetypeUsers, viewModel);
      RhinoApp.WriteLine(Localization.LocalizeString("Selected {0} object(s) using line pattern {1}", 3880), selected, DisplayName(entry));
    }, true);
  }

  private static RevealAction BuildSelectByHatchPatternAction(AuditEntry entry, RhinoDoc doc, AuditViewModel viewModel = null)
  {
    return new RevealAction(Localization.LocalizeString("Select all hatches using this pattern", 3881), () =>
    {
      HatchPattern pattern = doc.HatchPatterns.FindId(entry.Id);
      if (pattern == null)
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Could not resolve hatch pattern for entry: {0}", 3882), entry.Id);
        return;
      }

      // Hatches are compared by pattern index, not id, so the id is first turned into the table
      // index.
      int patternIndex = pattern.Index;
      RhinoObject[] hatches = doc.Objects.GetObjectsByType<HatchObject>()
        .Where(h => h?.HatchGeometry != null && h.HatchGeometry.PatternIndex == patternIndex)
        .Cast<RhinoObject>()
        .ToArray();
      int selected = SelectAll(doc, hatches, viewModel);
      RhinoApp.WriteLine(Localization.LocalizeString("Selected {0} hatch(es) using pattern {1}", 3883), selected, DisplayName(entry));
    }, true);
  }

  private static RevealAction BuildSelectObjectsUsingMaterialAction(Guid renderMaterialId, string displayName, RhinoDoc doc, AuditViewModel viewModel)
  {
    return new RevealAction(Localization.LocalizeString("Select objects using this material", 4033), () =>
    {
      int selected = SelectObjectsUsingMaterial(doc, renderMaterialId, viewModel);
      // No referencer list is passed, so a zero count always prints the "no objects" message.
      ReportSelection(selected, displayName, null,
        Localization.LocalizeString("Selected {0} object(s) using material {1}", 4034),
        Localization.LocalizeString("No objects in this document use material {0}", 4035));
    }, true);
  }

  private static RevealAction BuildSelectObjectsUsingLegacyMaterialAction(AuditEntry entry, RhinoDoc doc, AuditViewModel viewModel)
  {
    return new RevealAction(Localization.LocalizeString("Select objects using this material", 4036), () =>
    {
      // A legacy material is bridged to its render material through the instance id; if the
      // material is missing, Guid.Empty flows on, matches nothing and the report says no objects
      // use it.
      Rhino.DocObjects.Material legacyMaterial = doc.Materials.FirstOrDefault(m => m != null && m.Id == entry.Id);
      Guid renderMaterialId = legacyMaterial?.RenderMaterialInstanceId ?? Guid.Empty;
      int selected = SelectObjectsUsingMaterial(doc, renderMaterialId, viewModel);
      ReportSelection(selected, DisplayName(entry), null,
        Localization.LocalizeString("Selected {0} object(s) using material {1}", 4037),
        Localization.LocalizeString("No objects in this document use material {0}", 4038));
    }, true);
  }

  private static RevealAction BuildSelectObjectsUsingTextureAction(AuditEntry entry, RhinoDoc doc, AuditViewModel viewModel)
  {
    return new RevealAction(Localization.LocalizeString("Select objects using this texture", 4039), () =>
    {
      // Finds top-level materials and environments whose content tree contains this texture;
      // objects are then selected only through the material roots among them.
      List<(Guid Id, string Name, bool IsMaterial)> roots =
        FindTopLevelContentReferencing(doc, c => c.Id == entry.Id);
      int selected = SelectObjectsUsingContentRoots(doc, roots, viewModel);
      // Passing the roots lets a zero result say which environments or materials reference the
      // texture, instead of claiming nothing uses it.
      ReportSelection(selected, DisplayName(entry), roots,
        Localization.LocalizeString("Selected {0} object(s) using texture {1}", 4040),
        Localization.LocalizeString("Nothing in this document uses texture {0}", 4041),
        Localization.LocalizeString("No objects use texture {0} — it is referenced by: {1}", 4042));
    }, true);
  }

  private static RevealAction BuildTraceTextureToSourceAction(AuditEntry entry, RhinoDoc doc, AuditViewModel viewModel)
  {
    return new RevealAction(Localization.LocalizeString("Select a material or environment that uses this texture", 4043), () =>
    {
      List<(Guid Id, string Name, bool IsMaterial)> roots =
        FindTopLevelContentReferencing(doc, c => c.Id == entry.Id);
      TraceToContentRoots(doc, roots, viewModel, DisplayName(entry));
    }, true);
  }

  private static IEnumerable<RevealAction> BuildEmbeddedFileActions(AuditEntry entry, RhinoDoc doc, AuditViewModel viewModel)
  {
    // Matching is by bare file name, so "textures/Wood.JPG" reduces to "Wood.JPG"; with no usable
    // name the iterator yields no actions at all.
    string baseName = string.IsNullOrEmpty(entry.ReferencedFileName) ? null : Path.GetFileName(entry.ReferencedFileName);
    if (string.IsNullOrEmpty(baseName))
    {
      yield break;
    }

    yield return new RevealAction(Localization.LocalizeString("Select objects using this file", 4044), () =>
    {
      // The same predicate is evaluated against every node in every material and environment tree,
      // once for each click.
      List<(Guid Id, string Name, bool IsMaterial)> roots =
        FindTopLevelContentReferencing(doc, c => ContentReferencesFile(c, baseName));
      int selected = SelectObjectsUsingContentRoots(doc, roots, viewModel);
      ReportSelection(selected, baseName, roots,
        Localization.LocalizeString("Selected {0} object(s) using file {1}", 4045),
        Localization.LocalizeString("Nothing in this document uses file {0}", 4046),
        Localization.LocalizeString("No objects use file {0} — it is referenced by: {1}", 4047));
    }, true);

    yield return new RevealAction(Localization.LocalizeString("Select a material or environment that uses this file", 4048), () =>
    {
      List<(Guid Id, string Name, bool IsMaterial)> roots =
        FindTopLevelContentReferencing(doc, c => ContentReferencesFile(c, baseName));
      TraceToContentRoots(doc, roots, viewModel, baseName);
    }, true);
  }

  /// <summary>Selects every object that references the material through any slot (current material, backface, or any subobject slot).</summary>
  private static int SelectObjectsUsingMaterial(RhinoDoc doc, Guid renderMaterialId, AuditViewModel viewModel)
  {
    // An empty id is left out, so the set stays empty and no object can match; the previous menu
    // selection is still cleared and zero is returned.
    HashSet<Guid> ids = new();
    if (renderMaterialId != Guid.Empty)
    {
      ids.Add(renderMaterialId);
    }

    return SelectObjectsUsingMaterialIds(doc, ids, viewModel);
  }

  private static int SelectObjectsUsingContentRoots(RhinoDoc doc, List<(Guid Id, string Name, bool IsMaterial)> roots, AuditViewModel viewModel)
  {
    // Environment roots are skipped because objects reference materials, not environments; with
    // only environment roots the count is zero.
    HashSet<Guid> ids = new();
    foreach ((Guid Id, string Name, bool IsMaterial) root in roots)
    {
      if (root.IsMaterial && root.Id != Guid.Empty)
      {
        ids.Add(root.Id);
      }
    }

    return SelectObjectsUsingMaterialIds(doc, ids, viewModel);
  }

  /// <summary>Selects every object that references any of the render material ids; the selected count.</summary>
  private static int SelectObjectsUsingMaterialIds(RhinoDoc doc, HashSet<Guid> renderMaterialIds, AuditViewModel viewModel)
  {
    // The query is materialised with ToList before SelectAll starts selecting, so the scan of the
    // object table finishes before any selection changes.
    return SelectAll(doc, doc.Objects.Where(o => ObjectUsesAnyMaterial(o, renderMaterialIds)).ToList(), viewModel);
  }

  private static bool ObjectUsesAnyMaterial(RhinoObject obj, HashSet<Guid> renderMaterialIds)
  {
    // Stops at the first material id found in the set; the same id may be yielded twice (front and
    // back), which does not affect the result.
    return EnumerateObjectRenderMaterialIds(obj).Any(renderMaterialIds.Contains);
  }

  /// <summary>All render material ids an object references: current, backface, and every subobject slot.</summary>
  public static IEnumerable<Guid> EnumerateObjectRenderMaterialIds(RhinoObject obj)
  {
    if (obj == null)
    {
      yield break;
    }

    // The argument picks the front material (true) or the back material (false); each is yielded
    // only when one resolves.
    Rhino.Render.RenderMaterial current = obj.GetRenderMaterial(true);
    if (current != null)
    {
      yield return current.Id;
    }

    Rhino.Render.RenderMaterial backface = obj.GetRenderMaterial(false);
    if (backface != null)
    {
      yield return backface.Id;
    }

    if (obj.HasSubobjectMaterials)
    {
      // Per-component material slots are read only when the object reports that it has subobject
      // materials.
      foreach (ComponentIndex index in obj.SubobjectMaterialComponents)
      {
        Rhino.Render.RenderMaterial slot = obj.GetRenderMaterial(index);
        if (slot != null)
        {
          yield return slot.Id;
        }
      }
    }
  }

  /// <summary>Jumps from a texture to the material/environment that uses it: opens that panel, reports the
  /// source, and notifies the view model of the first matching content.</summary>
  private static void TraceToContentRoots(RhinoDoc doc, List<(Guid Id, string Name, bool IsMaterial)> roots, AuditViewModel viewModel, string sourceName)
  {
    // An empty root list prints a single notice and opens no panel.
    if (roots == null || roots.Count == 0)
    {
      RhinoApp.WriteLine(Localization.LocalizeString("Nothing in this document uses {0}.", 4049), sourceName);
      return;
    }

    // Materials are collected before environments, so roots[0] is a material whenever any material
    // matched, which keeps the opened panel and the notified entry consistent; only an
    // all-environment list opens the Environment panel.
    bool anyMaterial = roots.Any(r => r.IsMaterial);
    Panels.OpenPanel(anyMaterial ? PanelIds.Materials : PanelIds.Environment, true);
    viewModel?.NotifyRevealEntry(roots[0].Id);
    // A root with an empty name is shown by its id, as JoinNames does for the full list.
    string firstName = string.IsNullOrEmpty(roots[0].Name) ? roots[0].Id.ToString() : roots[0].Name;
    if (roots.Count == 1)
    {
      RhinoApp.WriteLine(Localization.LocalizeString("Selected {0}, which uses {1}.", 4050), firstName, sourceName);
    }
    else
    {
      // With several roots the message names the first and then lists all of them, for example 3
      // roots give "Selected A. 3 items use wood.jpg: A, B, C".
      RhinoApp.WriteLine(string.Format(
        Localization.LocalizeString("Selected {0}. {1} items use {2}: {3}", 4051),
        firstName, roots.Count, sourceName, JoinNames(roots)));
    }
  }

  private static void ReportSelection(int count, string name, IReadOnlyList<(Guid Id, string Name, bool IsMaterial)> referencers, string selectedFormat, string noneFormat, string referencedFormat = null)
  {
    // Three outcomes: a positive count prints the selected message; zero with known referencers
    // and a referenced format prints who references it; otherwise the "none" message is printed.
    if (count > 0)
    {
      RhinoApp.WriteLine(selectedFormat, count, name);
      return;
    }

    if (referencedFormat != null && referencers != null && referencers.Count > 0)
    {
      RhinoApp.WriteLine(referencedFormat, name, JoinNames(referencers));
    }
    else
    {
      RhinoApp.WriteLine(noneFormat, name);
    }
  }

  private static string JoinNames(IEnumerable<(Guid Id, string Name, bool IsMaterial)> roots)
  {
    return string.Join(", ", roots.Select(r => string.IsNullOrEmpty(r.Name) ? r.Id.ToString() : r.Name));
  }

  /// <summary>
  /// Only top-level contents are returned, each at most once, even when the match is nested several
  /// levels deep inside it.
  /// </summary>
  private static List<(Guid Id, string Name, bool IsMaterial)> FindTopLevelContentReferencing(RhinoDoc doc, Func<Rhino.Render.RenderContent, bool> match)
  {
    List<(Guid Id, string Name, bool IsMaterial)> result = new();
    if (doc == null)
    {
      return result;
    }

    CollectReferencing(doc.RenderMaterials, true, match, result);
    CollectReferencing(doc.RenderEnvironments, false, match, result);
    return result;
  }

  private static void CollectReferencing<T>(IEnumerable<T> topLevel, bool isMaterial, Func<Rhino.Render.RenderContent, bool> match, List<(Guid Id, string Name, bool IsMaterial)> result)
    where T : Rhino.Render.RenderContent
  {
    foreach (T root in topLevel)
    {
      // A root is added when it or any descendant matches; the descendant itself is never
      // recorded.
      if (root != null && SubtreeMatches(root, match))
      {
        result.Add((root.Id, root.Name, isMaterial));
      }
    }
  }

  private static bool SubtreeMatches(Rhino.Render.RenderContent content, Func<Rhino.Render.RenderContent, bool> match)
  {
    if (content == null)
    {
      return false;
    }

    // The node is tested before its children, and the first hit anywhere in the subtree ends the
    // whole search.
    if (match(content))
    {
      return true;
    }

    // Children are walked as a linked list through FirstChild and NextSibling, recursing
    // depth-first into each child.
    for (Rhino.Render.RenderContent child = content.FirstChild; child != null; child = child.NextSibling)
    {
      if (SubtreeMatches(child, match))
      {
        return true;
      }
    }

    return false;
  }

  /// <summary>True when this content's embedded files (or, for a texture, its file name) reference the file.</summary>
  private static bool ContentReferencesFile(Rhino.Render.RenderContent content, string baseName)
  {
    if (content == null)
    {
      return false;
    }

    // The embedded file list is tried first; only when it yields no match is a texture's own file
    // name consulted.
    string[] embedded = content.GetEmbeddedFilesList();
    if (embedded != null && embedded.Any(f => FileNameEquals(f, baseName)))
    {
      return true;
    }

    return content is Rhino.Render.RenderTexture texture
      && FileNameEquals(GetTextureFileName(texture), baseName);
  }

  private static string GetTextureFileName(Rhino.Render.RenderTexture texture)
  {
    if (texture == null)
    {
      return null;
    }

    // Any exception from building the simulated texture is swallowed and treated as "no file
    // name", so that texture simply does not match.
    try
    {
      using Rhino.Render.SimulatedTexture simulated = texture.SimulatedTexture(Rhino.Render.RenderTexture.TextureGeneration.Skip, -1, null);
      return simulated?.Filename;
    }
    catch
    {
      return null;
    }
  }

  /// <summary>
  /// Both sides are reduced to base names and compared ordinally, ignoring case: "Maps/Wood.JPG"
  /// equals "wood.jpg", but an empty name on either side never matches.
  /// </summary>
  private static bool FileNameEquals(string fileReference, string baseName)
  {
    if (string.IsNullOrEmpty(fileReference) || string.IsNullOrEmpty(baseName))
    {
      return false;
    }

    string fileName = Path.GetFileName(fileReference);
    return string.Equals(fileName, baseName, StringComparison.OrdinalIgnoreCase);
  }

  // ------------------------------------------------------------------ //
  //  Shared helpers                                                     //
  // ------------------------------------------------------------------ //

  /// <summary>Selects the supplied objects in the document (clearing the previous menu selection) and redraws. Returns the selected count.</summary>
  private static int SelectAll(RhinoDoc doc, IEnumerable<RhinoObject> objects, AuditViewModel viewModel = null, bool zoomToSelection = false)
  {
    // Done before the loop, so even a call with no objects clears the previous menu selection.
    DeselectPreviousMenuSelection(viewModel, doc);

    List<Guid> selectedIds = new();
    BoundingBox combined = BoundingBox.Unset;
    int count = 0;
    foreach (RhinoObject obj in objects)
    {
      if (obj == null)
      {
        continue;
      }

      // Only objects the document actually selects are counted and recorded; null entries and
      // objects that refuse selection are left out of both the count and the recorded ids.
      if (doc.Objects.Select(obj.Id, true))
      {
        count++;
        selectedIds.Add(obj.Id);
        if (zoomToSelection)
        {
          // The first valid box replaces the Unset starting value, and later valid boxes are
          // unioned into it; objects without geometry or a valid box add nothing to the zoom.
          BoundingBox objBbox = obj.Geometry?.GetBoundingBox(true) ?? BoundingBox.Unset;
          if (objBbox.IsValid)
          {
            combined = combined.IsValid ? BoundingBox.Union(combined, objBbox) : objBbox;
          }
        }
      }
    }

    // Recorded even when empty, so a later action has nothing stale to deselect.
    RecordMenuSelection(viewModel, selectedIds);

    foreach (Rhino.Display.RhinoView view in doc.Views)
    {
      // With zooming off, or when no selected object had a valid box, views are only redrawn.
      if (zoomToSelection && combined.IsValid)
      {
        view.ActiveViewport.SetCameraTarget(combined.Center, true);
        view.ActiveViewport.ZoomBoundingBox(combined);
      }

      view.Redraw();
    }

    return count;
  }

  private static string DisplayName(AuditEntry entry)
  {
    // Whitespace-only names count as missing, so such entries are shown by their id.
    return string.IsNullOrWhiteSpace(entry.Name) ? entry.Id.ToString() : entry.Name;
  }
}
