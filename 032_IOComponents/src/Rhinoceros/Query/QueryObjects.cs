/*
 * Queries a Rhino document's objects for a Grasshopper component, sorts them into typed outputs,
 * and decides from document events when a new solution is needed. BeforeSolveInstance folds the
 * type tags of the outputs present into ObjectTypeFilter and caches the locked, hidden and
 * selected flags. SolveInstance then reads the name, layer, group and layout filters, enumerates
 * the manifest once and gives each output the objects whose type matches its tag. Handlers
 * registered in AddModelHandlers reuse the cached flags and the current input values to drop
 * changes that cannot alter the result, and call DocumentModified otherwise.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Grasshopper.Rhinoceros.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.Display;

namespace IOComponents.Rhinoceros.Query
{
  /// <summary>
  /// Abstract base for query components. Derived classes pass the name and category and may change
  /// ExcludeInstanceDefinitionGeometry. Inputs and outputs come from shared static definitions, so
  /// every instance is built from the same parameter set.
  /// </summary>
  public abstract class QueryObjects : QueryContent
  {
    #region (params implementation)

    /// <summary>
    /// Parameter names used as lookup keys. Each string both names a definition and is passed to
    /// Input, TryGetData and IndexOfInputParam, so editing one here changes every lookup that uses
    /// it.
    /// </summary>
    protected const string _Layout_   = "Layout";
    protected const string _Name_     = "Name";
    protected const string _Layer_    = "Layer";
    protected const string _Group_    = "Group";
    protected const string _Locked_   = "Locked";
    protected const string _Hidden_   = "Hidden";
    protected const string _Selected_ = "Selected";

    /// <summary>
    /// Name, Layer and Group are optional match-text filters whose matching method, including
    /// negation, is set on the parameter. Locked and Hidden default to true and Selected to false,
    /// the same values the fields start with and ClearData restores.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_MatchText
      {
        Name = _Name_,
        NickName = "N",
        Description =
          "An optional object name filter." + Environment.NewLine + "Right-click on this parameter to set the matching method.",
        Optional = true
      }),
      new ParamDefinition(new Param_MatchText
      {
        Name = _Layer_,
        NickName = "L",
        Description = "An optional layer name filter." + Environment.NewLine + "Right-click on this parameter to set the matching method.",
        Optional = true
      }),
      new ParamDefinition(new Param_MatchText
      {
        Name = _Group_,
        NickName = "G",
        Description = "An optional group name filter." + Environment.NewLine + "Right-click on this parameter to set the matching method.",
        Optional = true
      }),
      new ParamDefinition(new Param_Boolean
      {
        Name = _Locked_,
        NickName = "Lo",
        Description = "Include locked objects.",
      }.SetDefaultValue(true), ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean
      {
        Name = _Hidden_,
        NickName = "Ho",
        Description = "Include hidden objects.",
      }.SetDefaultValue(true), ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean
      {
        Name = _Selected_,
        NickName = "So",
        Description = "Include only selected objects.",
      }.SetDefaultValue(false), ParamRelevance.Primary)
    };

    /// <summary>
    /// Each output carries an ObjectType as its tag. BeforeSolveInstance ORs the tags of the
    /// outputs present into the enumeration filter, and SolveInstance gives an output the objects
    /// whose type shares a bit with its tag. Objects uses the full ModelObject mask minus lights
    /// and details, so it overlaps every typed output.
    /// </summary>
    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_ModelObject  // 0
      {
        Name        = "Phantoms",
        NickName    = "P",
        Description = "The resultant list of available phantom objects.",
        Hidden      = true,
        ExpireOnChange = null,
        Access      = GH_ParamAccess.list
      }, ParamRelevance.Occasional, ObjectType.Phantom),
      new ParamDefinition(new Param_ModelObject  // 1
      {
        Name        = "Objects",
        NickName    = "O",
        Description = "The resultant list of available Rhino objects.",
        Hidden      = true,
        ExpireOnChange = null,
        Access      = GH_ParamAccess.list
      }, ParamRelevance.Primary, ModelObject.ObjectTypeMask & ~(ObjectType.Light | ObjectType.Detail)),
      new ParamDefinition(new Param_ModelObject  // 2
      {
        Name        = "Block Instances",
        NickName    = "Bi",
        Description = "The resultant list of available block instances.",
        Hidden      = true,
        ExpireOnChange = null,
        Access      = GH_ParamAccess.list
      }, ParamRelevance.Secondary, ObjectType.InstanceReference),
      new ParamDefinition(new Param_ModelObject  // 3
      {
        Name        = "Points",
        NickName    = "P",
        Description = "The resultant list of available point objects.",
        Hidden      = true,
        ExpireOnChange = null,
        Access      = GH_ParamAccess.list
      }, ParamRelevance.Secondary, ObjectType.Point),
      new ParamDefinition(new Param_ModelObject  // 4
      {
        Name        = "Point Clouds",
        NickName    = "Pc",
        Description = "The resultant list of available point cloud objects.",
        Hidden      = true,
        ExpireOnChange = null,
        Access      = GH_ParamAccess.list
      }, ParamRelevance.Secondary, ObjectType.PointSet),
      new ParamDefinition(new Param_ModelObject  // 5
      {
        Name        = "Curves",
        NickName    = "C",
        Description = "The resultant list of available curve objects.",
        Hidden      = true,
        ExpireOnChange = null,
        Access      = GH_ParamAccess.list
      }, ParamRelevance.Secondary, ObjectType.Curve),
      new ParamDefinition(new Param_ModelObject  // 6
      {
        Name        = "Surfaces",
        NickName    = "S",
        Description = "The resultant list of available surface objects.",
        Hidden      = true,
        ExpireOnChange = null,
        Access      = GH_ParamAccess.list
      }, ParamRelevance.Secondary, ObjectType.Surface),
      new ParamDefinition(new Param_ModelObject  // 7
      {
        Name        = "Extrusions",
        NickName    = "E",
        Description = "The resultant list of available extrusion objects.",
        Hidden      = true,
        ExpireOnChange = null,
        Access      = GH_ParamAccess.list
      }, ParamRelevance.Secondary, ObjectType.Extrusion),
      new ParamDefinition(new Param_ModelObject  // 8
      {
        Name        = "Breps",
        NickName    = "B",
        Description = "The resultant list of available brep objects.",
        Hidden      = true,
        ExpireOnChange = null,
        Access      = GH_ParamAccess.list
      }, ParamRelevance.Secondary, ObjectType.Brep),
      new ParamDefinition(new Param_ModelObject  // 9
      {
        Name        = "SubDs",
        NickName    = "Sd",
        Description = "The resultant list of available subd objects.",
        Hidden      = true,
        ExpireOnChange = null,
        Access      = GH_ParamAccess.list
      }, ParamRelevance.Secondary, ObjectType.SubD),
      new ParamDefinition(new Param_ModelObject  // 10
      {
        Name        = "Meshes",
        NickName    = "M",
        Description = "The resultant list of available mesh objects.",
        Hidden      = true,
        ExpireOnChange = null,
        Access      = GH_ParamAccess.list
      }, ParamRelevance.Secondary, ObjectType.Mesh),
      new ParamDefinition(new Param_ModelObject  // 11
      {
        Name        = "Hatches",
        NickName    = "H",
        Description = "The resultant list of available hatch objects.",
        Hidden      = true,
        ExpireOnChange = null,
        Access      = GH_ParamAccess.list
      }, ParamRelevance.Secondary, ObjectType.Hatch),
      new ParamDefinition(new Param_ModelObject  // 12
      {
        Name        = "Annotation Dots",
        NickName    = "Ad",
        Description = "The resultant list of available annotation dots.",
        Hidden      = true,
        ExpireOnChange = null,
        Access      = GH_ParamAccess.list
      }, ParamRelevance.Secondary, ObjectType.TextDot),
      new ParamDefinition(new Param_ModelObject  // 13
      {
        Name        = "Annotations",
        NickName    = "A",
        Description = "The resultant list of available annotations.",
        Hidden      = true,
        ExpireOnChange = null,
        Access      = GH_ParamAccess.list
      }, ParamRelevance.Secondary, ObjectType.Annotation),
      new ParamDefinition(new Param_ModelObject  // 14
      {
        Name        = "Clipping Planes",
        NickName    = "Cp",
        Description = "The resultant list of available clipping planes.",
        Hidden      = true,
        ExpireOnChange = null,
        Access      = GH_ParamAccess.list
      }, ParamRelevance.Secondary, ObjectType.ClipPlane)
    };

    #endregion // (params implementation)



    #region (field members)

    /// <summary>
    /// Union of the tags of the outputs still on the component, recomputed before each solve. It
    /// drives the enumerator type filter, the selected-objects check and event relevance. Example:
    /// with only Curves and Meshes present it is Curve | Mesh, so adding a point expires nothing.
    /// </summary>
    private ObjectType ObjectTypeFilter;

    /// <summary>
    /// Cached from the Locked and Hidden inputs before each solve, so event handlers can test them
    /// without reading input data. ClearData restores true.
    /// </summary>
    private bool IncludeLocked = true;
    private bool IncludeHidden = true;

    /// <summary>
    /// True when any Selected input value is true. _SelectedObjectsExist memoizes the document-wide
    /// selection check for one solution; null means not yet computed, and it is reset both before
    /// and after each solve.
    /// </summary>
    private bool ExcludeUnselected;
    private bool? _SelectedObjectsExist;

    /// <summary>
    /// When true, events on instance-definition geometry are ignored, and
    /// VariableParameterMaintenance previews only the Objects output when it exists.
    /// </summary>
    protected bool ExcludeInstanceDefinitionGeometry = true;

    /// <summary>
    /// Group list used for objects whose GetGroupList returns null. Its single -1 lets them match
    /// groupIndices only when SolveInstance has added -1 to that set.
    /// </summary>
    private static readonly int[] NoGroups = { -1 };

    /// <summary>
    /// Ids recorded by OnObjectReplaced. OnObjectAdded and OnObjectUndeleted remove an id and skip
    /// that event. OnObjectDeleted only checks membership, so the id survives a delete and is
    /// consumed by a later add.
    /// </summary>
    private readonly HashSet<Guid> ObjectsInFlux = new HashSet<Guid>();

    #endregion // (field members)



    #region (construction/destruction)

    protected internal QueryObjects(string name, string nickname, string description, string category, string subCategory)
      : base                       (name,  nickname,  description,  category,  subCategory) { }

    #endregion // (construction/destruction)



    #region (properties/data)

    protected override ParamDefinition[] Inputs  => inputs;

    protected override ParamDefinition[] Outputs => outputs;

    #endregion // (properties/data)



    #region (private methods)

    /// <summary>
    /// Resets the cached input flags to their defaults, so events arriving before the next
    /// BeforeSolveInstance are filtered as if the inputs were unset. ObjectTypeFilter and the
    /// selection cache keep their values.
    /// </summary>
    public override void ClearData()
    {
      IncludeLocked = true;
      IncludeHidden = true;

      ExcludeUnselected = false;

      base.ClearData();
    }

    /// <summary>
    /// Adds to the base check: when only selected objects are wanted and nothing of the filtered
    /// types is selected, the document cannot contribute output, so its events are ignored.
    /// </summary>
    protected override bool IsRelevantDocument(RhinoDoc document, bool closing = false)
    {
      if (!base.IsRelevantDocument(document, closing))
        return false;

      if (ExcludeUnselected && !SelectedObjectsMayExist())
        return false;

      return true;
    }

    /// <summary>
    /// Null is never relevant. Outside events (isEvent false), any non-null object passes, because
    /// the enumerator settings in SolveInstance already drop references, block-definition geometry
    /// and unfiltered types. For events, those rules are applied here instead.
    /// </summary>
    protected bool IsRelevantObject(RhinoObject rhinoObject, bool isEvent)
    {
      if (rhinoObject == null) return false;

      if (isEvent)
      {
        if (rhinoObject.IsReference) return false;
        if (ExcludeInstanceDefinitionGeometry && rhinoObject.IsInstanceDefinitionGeometry) return false;
        if ((ModelObject.GetObjectType(rhinoObject) & ObjectTypeFilter) == 0) return false;
      }

      return true;
    }

    /// <summary>
    /// Resets the selection cache and derives ObjectTypeFilter and the cached flags before calling
    /// the base. Events handled during the solve then see values matching this solution's inputs.
    /// </summary>
    protected override void BeforeSolveInstance()
    {
      _SelectedObjectsExist = null;

      var queryObjectTypeFilter = ObjectType.None;

      // Only tagged outputs still present on the component count, so an output the user removed
      // drops its type. Example: Curves (Curve) plus Breps (Brep) gives Curve | Brep.
      foreach(var output in Outputs.Where(x => x.Tag != null))
        if (Params.IndexOfOutputParam(output.Param.Name) != -1)
          queryObjectTypeFilter |= (ObjectType) output.Tag;

      ObjectTypeFilter = queryObjectTypeFilter;

      // Locked and hidden are included only when every supplied value is true; an empty or missing
      // input gives true, matching the solver default.
      IncludeLocked     = Input<Param_Boolean>(Params, _Locked_  )?.VolatileData?.AllData(true).OfType<GH_Boolean>().All(x => x.Value) != false;
      IncludeHidden     = Input<Param_Boolean>(Params, _Hidden_  )?.VolatileData?.AllData(true).OfType<GH_Boolean>().All(x => x.Value) != false;
      // Selected works the other way round: any true value turns selection filtering on, and a
      // missing or empty input gives false.
      ExcludeUnselected = Input<Param_Boolean>(Params, _Selected_)?.VolatileData?.AllData(true).OfType<GH_Boolean>().Any(x => x.Value) == true;

      base.BeforeSolveInstance();
    }

    /// <summary>
    /// Clearing the cache makes checks outside a solution query the document every time.
    /// </summary>
    protected override void AfterSolveInstance()
    {
      _SelectedObjectsExist = null;

      base.AfterSolveInstance();
    }

    /// <summary>
    /// While Computing, the result is computed once and reused for the rest of the solution. In any
    /// other phase it is queried fresh, because selection can change between events. A null
    /// document yields false.
    /// </summary>
    private bool SelectedObjectsMayExist()
    {
      if (Phase != GH_SolutionPhase.Computing)
        return CurrentDocument?.Objects.SelectedObjectsExist(ObjectTypeFilter, false) ?? false;

      _SelectedObjectsExist ??= CurrentDocument?.Objects.SelectedObjectsExist(ObjectTypeFilter, false) ?? false;

      return _SelectedObjectsExist.Value;
    }

    /// <summary>
    /// Runs after the base maintenance, only when instance-definition geometry is excluded. Without
    /// an Objects output, every output is previewed. With one, every output is hidden and only
    /// Objects is shown; its mask overlaps the typed outputs, so each object is previewed once.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      if (ExcludeInstanceDefinitionGeometry)
      {
        var outIndex = Params.IndexOfOutputParam("Objects");

        if (outIndex < 0)
        {
          foreach (var previewObject in Params.Output.OfType<IGH_PreviewObject>())
            previewObject.Hidden = false;
        }
        else
        {
          foreach (var previewObject in Params.Output.OfType<IGH_PreviewObject>())
            previewObject.Hidden = true;

          (Params.Output[outIndex] as IGH_PreviewObject).Hidden = false;
        }
      }
    }

    /// <summary>
    /// Each TryGetData that returns false ends the solve before any output is set. A null filter
    /// value disables that filter below.
    /// </summary>
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      var document = CurrentDocument;
      if (document == null) return;

      // Nothing to fill when every output has been removed.
      if (Params.Output.Count == 0) return;

      #region (input)

      if (!TryGetData<string>(DA, _Name_,     out var nameFilter)) return;
      if (!TryGetData<string>(DA, _Layer_,    out var layerFilter)) return;
      if (!TryGetData<string>(DA, _Group_,    out var groupFilter)) return;
      if (!TryGetData<bool>(DA, _Locked_,   out bool? includeLocked)) return;
      if (!TryGetData<bool>(DA, _Hidden_,   out bool? includeHidden)) return;
      if (!TryGetData<bool>(DA, _Selected_, out bool? exludeUnselected)) return;

      if (!TryGetData<ModelPageViewport>(DA, _Layout_, out var layout)) return;
      // Skips enumeration entirely when selection filtering is on and nothing of the filtered
      // types is selected.
      if (exludeUnselected == true && !SelectedObjectsMayExist()) return;

      #endregion // (input)

      #region (setup for evaluation)

      var nameParam  = Input<Param_MatchText>(Params, _Name_  );
      var layerParam = Input<Param_MatchText>(Params, _Layer_ );
      var groupParam = Input<Param_MatchText>(Params, _Group_ );

      // Resolves the layer filter once to the indices of the matching non-deleted layers, so each
      // object is tested by set lookup. A filter that matches no layer ends the solve.
      var layerIndices = layerFilter != null ? new HashSet<int>(document.Layers.Where(x => !x.IsDeleted && PassFilter(x, layerFilter, layerParam)).Select(x => x.Index)) : null;
      if (layerIndices != null && layerIndices.Count == 0) return;

      var groupIndices = groupFilter != null ? new HashSet<int>(document.Groups.Where(x => !x.IsDeleted && PassFilter(x, groupFilter, groupParam)).Select(x => x.Index)) : null;
      // Ungrouped objects map to -1 through NoGroups. The test parses as (Length == 0) != Negate,
      // so -1 is added for an empty non-negated filter or a non-empty negated one. Example: empty
      // filter, Negate false gives true != false, true; "A" with Negate true gives false != true,
      // true; "A" without Negate gives false.
      if (groupIndices != null && (groupFilter.Length == 0 != groupParam.Negate)) groupIndices.Add(-1);
      // Runs after the -1 step, so an empty group filter still proceeds when no group matches.
      if (groupIndices != null && groupIndices.Count == 0) return;

      // A layout without an id is looked up by page name; with an id, by view id. viewport
      // then holds the page's main viewport.
      var           view = layout == null ? null : layout.Id == null ? document.Views.FirstOrDefault(x => x is RhinoPageView page && page.PageName == layout.Path) : document.Views.Find(layout.Id.Value);
      var       viewport = view?.MainViewport;

      // A layout was supplied but no matching page view exists, so the solve produces nothing
      // instead of falling back to model space.
      if (layout != null && viewport == null) return;

      // An object must match the type union and this solve's hidden, locked and selected flags,
      // with a missing flag taking its default. It must also lie in model space, or in the
      // layout's page space limited to its viewport. Deleted, reference, block-definition, light,
      // grip and phantom objects are excluded.
      var visibilityFilter = new ObjectEnumeratorSettings
      {
        ObjectTypeFilter   = ObjectTypeFilter,
        NameFilter         = "*",
        HiddenObjects      = includeHidden ?? true,
        LockedObjects      = includeLocked ?? true,
        DeletedObjects     = false,
        ReferenceObjects   = false,
        IdefObjects        = false,
        IncludeLights      = false,
        IncludeGrips       = false,
        IncludePhantoms    = false,
        SpaceFilter        = layout == null ? ActiveSpace.ModelSpace : ActiveSpace.PageSpace,
        ViewportFilter     = viewport,
        SelectedObjectsFilter = exludeUnselected ?? false,
        SubObjectSelected  = false
      };

      #endregion // (setup for evaluation)

      #region (evaluation)

      // Disposed when SolveInstance returns, so the enumeration and the output filling below both
      // run inside this scope.
      using var _theLock = ModelManifest.SynchronizedScope(ExpireOnModelEvent);

      // Along the way, build a list for each relevant object, of their ObjectType and the reference for the
      // object created at the time, to not require repeated allocation of new reference objects later in the
      // process.

      var objects = new List<(ObjectType, ModelObject)>();

      // Objects are enumerated lazily. TakeWhileIsNotEscapeKeyDown can end the loop early, leaving
      // the outputs with the objects collected so far. IsRelevantObject with false only rejects
      // nulls here.
      foreach (var rhinoObject in document.Manifest.OfType<RhinoObject>()
                                                    .Where(x => IsRelevantObject(x, false)
                                                                     && visibilityFilter.PassFilter(x)
                                                                     && PassFilter(x, nameFilter, nameParam))
                                                    .TakeWhileIsNotEscapeKeyDown(this))
      {
        // Layer and group tests run after the enumerator and name tests. The group test passes
        // when any of the object's groups, or -1 for none, is in groupIndices.
        if (layerIndices != null && !layerIndices.Contains(rhinoObject.Attributes.LayerIndex)) continue;
        if (groupIndices != null && !groupIndices.Overlaps(rhinoObject.Attributes.GetGroupList() ?? NoGroups)) continue;

        objects.Add((ModelObject.GetObjectType(rhinoObject), (ModelObject) rhinoObject));
      }

      // Outputs is the full definition array, including outputs the user removed, and
      // TrySetDataList is looked up by name. Each output gets a lazy query of the objects whose
      // type bits intersect its tag; a null tag would take the whole mask. Example: a brep appears
      // in both Objects and Breps.
      foreach (var output in Outputs)
      {
        var selectedObjectType = output.Tag == null ? ModelObject.ObjectTypeMask : (ObjectType) output.Tag;

        TrySetDataList(DA, output.Param.Name, () => objects.Where(x => (selectedObjectType & x.Item1) != ObjectType.None).Select(x => x.Item2));
      }

      #endregion // (evaluation)
    }

    #region (event registration)

    /// <summary>
    /// RemoveModelHandlers must unsubscribe this same set, because RhinoDoc events are static and
    /// would otherwise keep calling this component.
    /// </summary>
    protected override void AddModelHandlers()
    {
      base.AddModelHandlers();

      RhinoDoc.AddRhinoObject              += OnObjectAdded;
      RhinoDoc.DeleteRhinoObject           += OnObjectDeleted;
      RhinoDoc.UndeleteRhinoObject         += OnObjectUndeleted;
      RhinoDoc.ReplaceRhinoObject          += OnObjectReplaced;
      RhinoDoc.ModifyObjectAttributes      += OnObjectAttributesModified;

      RhinoDoc.LayerTableEvent             += OnLayerTableEvent;
      RhinoDoc.GroupTableEvent             += OnGroupTableEvent;
      RhinoDoc.TextureMappingEvent         += OnTextureMappingEvent;

      RhinoDoc.SelectObjects               += OnSelectObjects;
      RhinoDoc.DeselectObjects             += OnDeselectObjects;
      RhinoDoc.DeselectAllObjects          += OnDeselectAllObjects;
    }

    /// <summary>
    /// Mirrors AddModelHandlers handler for handler.
    /// </summary>
    protected override void RemoveModelHandlers()
    {
      base.RemoveModelHandlers();

      RhinoDoc.AddRhinoObject              -= OnObjectAdded;
      RhinoDoc.DeleteRhinoObject           -= OnObjectDeleted;
      RhinoDoc.UndeleteRhinoObject         -= OnObjectUndeleted;
      RhinoDoc.ReplaceRhinoObject          -= OnObjectReplaced;
      RhinoDoc.ModifyObjectAttributes      -= OnObjectAttributesModified;

      RhinoDoc.LayerTableEvent             -= OnLayerTableEvent;
      RhinoDoc.GroupTableEvent             -= OnGroupTableEvent;
      RhinoDoc.TextureMappingEvent         -= OnTextureMappingEvent;

      RhinoDoc.SelectObjects               -= OnSelectObjects;
      RhinoDoc.DeselectObjects             -= OnDeselectObjects;
      RhinoDoc.DeselectAllObjects          -= OnDeselectAllObjects;
    }

    /// <summary>
    /// Records the id, then forwards with attributesChanged false, so ObjectTableEvent ignores a
    /// replace that keeps the object type. The add and delete notifications for the same id are
    /// then skipped through ObjectsInFlux.
    /// </summary>
    private void OnObjectReplaced(object sender, RhinoReplaceObjectEventArgs e)
    {
      ObjectsInFlux.Add(e.ObjectId);

      ObjectTableEvent(false,
                       e.NewRhinoObject, e.NewRhinoObject.Attributes,
                       e.OldRhinoObject, e.OldRhinoObject.Attributes);
    }

    /// <summary>
    /// Remove both tests for the id and clears it, so an add for a recorded id is swallowed once
    /// and later adds are processed.
    /// </summary>
    private void OnObjectAdded(object sender, RhinoObjectEventArgs e)
    {
      if (ObjectsInFlux.Remove(e.ObjectId)) return;

      ObjectTableEvent(null,
                       e.TheObject, e.TheObject.Attributes,
                       null,        null);
    }

    /// <summary>
    /// Uses Contains, not Remove, so the recorded id stays for the add that follows.
    /// </summary>
    private void OnObjectDeleted(object sender, RhinoObjectEventArgs e)
    {
      if (ObjectsInFlux.Contains(e.ObjectId)) return;

      ObjectTableEvent(null,
                       null,        null,
                       e.TheObject, e.TheObject.Attributes);
    }

    /// <summary>
    /// Treated like an add: a recorded id is consumed once and the event is skipped.
    /// </summary>
    private void OnObjectUndeleted(object sender, RhinoObjectEventArgs e)
    {
      if (ObjectsInFlux.Remove(e.ObjectId)) return;

      ObjectTableEvent(null,
                       e.TheObject, e.TheObject.Attributes,
                       null,        null);
    }

    /// <summary>
    /// Passes the same object as both old and new, with the previous attributes, so the filters
    /// below compare old and new layer, groups, name and mode.
    /// </summary>
    private void OnObjectAttributesModified(object sender, RhinoModifyObjectAttributesEventArgs e)
    {
      ObjectTableEvent(true,
                       e.RhinoObject, e.RhinoObject.Attributes,
                       e.RhinoObject, e.OldAttributes);
    }

    /// <summary>
    /// Decides whether an object change can alter the query result, returning at the first filter
    /// that rules it out and otherwise calling DocumentModified. A change counts when either side
    /// passes a filter, so objects leaving the result expire it as well as objects entering.
    /// attributesChanged null means an add or delete, where one side is null.
    /// </summary>
    private void ObjectTableEvent(bool? attributesChanged,
                                  RhinoObject newObj, ObjectAttributes newAttr,
                                  RhinoObject oldObj, ObjectAttributes oldAttr)
    {
      // No solution has run yet, so there is nothing to expire.
      if (Phase == GH_SolutionPhase.Blank) return;

      var document = newObj?.Document ?? oldObj?.Document;
      if (!IsRelevantDocument(document)) return;
      if (!IsRelevantObject(oldObj, true) && !IsRelevantObject(newObj, true)) return;
      // attributesChanged is false only from OnObjectReplaced, where both objects are non-null. A
      // replace that keeps the object type is ignored.
      if (attributesChanged == false && oldObj.ObjectType == newObj.ObjectType)
        return;

      // The layout input is found by name. A negative index means the component has no such input,
      // and the no-layout rule below applies.
      var layoutIndex  = Params.IndexOfInputParam(_Layout_);
      var layouts      = layoutIndex < 0 ? null : Params.Input[layoutIndex] as Param_ModelPageViewport;
      var layoutValues = layouts?.VolatileData;

      // Without layouts, a change is ignored if either side is tied to a viewport. With layouts,
      // it passes only when the old or new ViewportId equals the Id of a supplied viewport.
      if (layoutIndex < 0 || layoutValues.IsEmpty)
      {
        if ((newAttr?.ViewportId ?? Guid.Empty) != Guid.Empty) return;
        if ((oldAttr?.ViewportId ?? Guid.Empty) != Guid.Empty) return;
      }
      else
      {
        if (oldAttr == null || layoutValues.AllData(true).OfType<ModelViewport>().All(x => x.Id != oldAttr.ViewportId))
          if (newAttr == null || layoutValues.AllData(true).OfType<ModelViewport>().All(x => x.Id != newAttr.ViewportId))
            return;
      }

      // Missing attributes count as hidden, so an add or delete is judged by its one real side;
      // hidden also covers hidden layers. Only changes where both sides are hidden are dropped,
      // which lets hide and show toggles through.
      if (!IncludeHidden)
      {
        var oldObjHidden = oldAttr == null || oldAttr.Mode == ObjectMode.Hidden || ModelLayer.IsLayerHidden(document.Layers[oldAttr.LayerIndex]) || ModelLayer.IsLayerHiddenOnModel(document.Layers[oldAttr.LayerIndex]);
        var newObjHidden = newAttr == null || newAttr.Mode == ObjectMode.Hidden || ModelLayer.IsLayerHidden(document.Layers[newAttr.LayerIndex]) || ModelLayer.IsLayerHiddenOnModel(document.Layers[newAttr.LayerIndex]);

        if (oldObjHidden && newObjHidden)
          return;  // ignore if both are hidden
      }

      var nameParam = Input<Param_MatchText>(Params, _Name_);

      var nameValues = nameParam?.VolatileData;
      // Dropped only when no supplied pattern matches either the new object or the old attributes.
      // With no patterns, every name passes.
      if (nameValues?.IsEmpty == false && nameValues.AllData(true).OfType<GH_String>().All
             (x => !PassFilter(newObj, x.Value, nameParam)
               && !PassFilter(oldAttr, x.Value, nameParam)))
        return;

      var layerParam = Input<Param_MatchText>(Params, _Layer_);

      var layerValues = layerParam?.VolatileData;
      // Null attributes count as not matching, so a delete is judged by its old layer alone.
      if (layerValues?.IsEmpty == false && layerValues.AllData(true).OfType<GH_String>().All
             (x => (newAttr == null || !PassFilter(document.Layers[newAttr.LayerIndex], x.Value, layerParam))
               && (oldAttr == null || !PassFilter(document.Layers[oldAttr.LayerIndex], x.Value, layerParam))))
        return;

      var groupParam = Input<Param_MatchText>(Params, _Group_);

      var groupValues = groupParam?.VolatileData;
      // Both a null side and a null group list make the All(...) != false test true, which counts
      // as no match. The change is dropped when no pattern matches any group on either side.
      if (groupValues?.IsEmpty == false && groupValues.AllData(true).OfType<GH_String>().All
             (x => (newAttr?.GetGroupList()?.All
                  (g => !PassFilter(document.Groups[g], x.Value, groupParam)) != false)
                && (oldAttr?.GetGroupList()?.All
                  (g => !PassFilter(document.Groups[g], x.Value, groupParam)) != false)))
        return;

      // Same rule as hidden: only changes where both sides are locked, by mode or by layer, are
      // dropped.
      if (!IncludeLocked)
      {
        var oldObjLocked = oldAttr == null || oldAttr.Mode == ObjectMode.Locked  || ModelLayer.IsLayerLocked(document.Layers[oldAttr.LayerIndex]);
        var newObjLocked = newAttr == null || newAttr.Mode == ObjectMode.Locked  || ModelLayer.IsLayerLocked(document.Layers[newAttr.LayerIndex]);

        if (oldObjLocked && newObjLocked)
          return;  // ignore if both are locked
      }

      DocumentModified(document);
    }

    /// <summary>
    /// Event types numbered above Modified are dropped by comparison, so this relies on the enum's
    /// order. Within Modified, a return skips the remaining checks, and DocumentModified may be
    /// called more than once for one event.
    /// </summary>
    private void OnLayerTableEvent(object sender, LayerTableEventArgs e)
    {
      if (Phase == GH_SolutionPhase.Blank) return;
      if (e.EventType > LayerTableEventType.Modified) return;
      if (!IsRelevantDocument(e.Document)) return;

      switch (e.EventType)
      {
        case LayerTableEventType.Modified:

          var layerParam = Input<Param_MatchText>(Params, _Layer_);

          var layerValues = layerParam?.VolatileData;
          if (layerValues?.IsEmpty == false)
          {
            // When the layer filter matches neither the old nor the new state, this returns before
            // the lock and hidden checks as well.
            if (layerValues.AllData(true).OfType<GH_String>().All
                (x => !PassFilter(e.NewState, x.Value, layerParam)
                  && !PassFilter(e.OldState, x.Value, layerParam)))
              return;

            // A rename can move the layer's objects into or out of the layer filter.
            if (e.OldState.Name != e.NewState.Name) DocumentModified(e.Document);
          }

          if (!IncludeLocked)
          {
            var oldLayerLocked = ModelLayer.IsLayerLocked(e.OldState);
            var newLayerLocked = ModelLayer.IsLayerLocked(e.NewState);

            // Both states locked: nothing changes for locking, and the hidden check is skipped
            // too.
            if (oldLayerLocked == true && newLayerLocked == true)
              return;  // ignore if both are locked

            if (oldLayerLocked != newLayerLocked)
              DocumentModified(e.Document);
          }

          if (!IncludeHidden)
          {
            var oldLayerHidden = ModelLayer.IsLayerHidden(e.OldState) || ModelLayer.IsLayerHiddenOnModel(e.OldState);
            var newLayerHidden = ModelLayer.IsLayerHidden(e.NewState) || ModelLayer.IsLayerHiddenOnModel(e.NewState);

            if (oldLayerHidden == true && newLayerHidden == true)
              return;  // ignore if both are hidden

            if (oldLayerHidden != newLayerHidden)
              DocumentModified(e.Document);
          }

          break;
      }
    }

    /// <summary>
    /// Only a rename matters, and only under an active group filter; a rename that matches a
    /// pattern on either side expires the solution.
    /// </summary>
    private void OnGroupTableEvent(object sender, GroupTableEventArgs e)
    {
      if (Phase == GH_SolutionPhase.Blank) return;
      if (e.EventType > GroupTableEventType.Modified) return;
      if (!IsRelevantDocument(e.Document)) return;

      switch (e.EventType)
      {
        case GroupTableEventType.Modified:

          if (e.OldState.Name != e.NewState.Name)
          {
            var groupParam = Input<Param_MatchText>(Params, _Group_);

            var groupValues = groupParam?.VolatileData;
            if (groupValues?.IsEmpty == false)
            {
              if (groupValues.AllData(true).OfType<GH_String>().All
                  (x =>   !PassFilter(e.NewState, x.Value, groupParam)
                       && !PassFilter(e.OldState, x.Value, groupParam)))
                return;

              DocumentModified(e.Document);
            }
          }

          break;
      }
    }

    /// <summary>
    /// Any texture-mapping modification in a relevant document expires the solution, with no
    /// further filtering.
    /// </summary>
    private void OnTextureMappingEvent(object sender, RhinoDoc.TextureMappingEventArgs e)
    {
      if (Phase == GH_SolutionPhase.Blank) return;
      if (e.EventType > RhinoDoc.TextureMappingEventType.Modified) return;
      if (!IsRelevantDocument(e.Document)) return;

      switch (e.EventType)
      {
        case RhinoDoc.TextureMappingEventType.Modified:
          DocumentModified(e.Document);
          break;
      }
    }

    /// <summary>
    /// Counts only while the output is limited to selected objects; then any selection in a
    /// relevant document expires the solution.
    /// </summary>
    private void OnSelectObjects(object sender, RhinoObjectSelectionEventArgs e)
    {
      if (!ExcludeUnselected) return;
      if (!IsRelevantDocument(e.Document)) return;

      DocumentModified(e.Document);
    }

    /// <summary>
    /// Expires only when at least one deselected object passes the event relevance rules.
    /// </summary>
    private void OnDeselectObjects(object sender, RhinoObjectSelectionEventArgs e)
    {
      if (!ExcludeUnselected) return;
      if (!e.RhinoObjects.Any(x => IsRelevantObject(x, true))) return;

      DocumentModified(e.Document);
    }

    /// <summary>
    /// Deselecting everything can only remove objects, so it is ignored when every output already
    /// holds no data.
    /// </summary>
    private void OnDeselectAllObjects(object sender, RhinoDeselectAllObjectsEventArgs e)
    {
      if (!ExcludeUnselected) return;
      if (Params.Output.All(x => x.VolatileData.DataCount == 0)) return;

      DocumentModified(e.Document);
    }

    #endregion // (event registration)

    #endregion // (private methods)
  }
}
