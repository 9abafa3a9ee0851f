/*
 * Keeps a named cache of model content inside a Rhino document, pushing, pulling, purging or
 * baking the input content against items that earlier runs left tracked in the document. When no
 * content is given, it only queries the cache. BeforeSolveInstance works out the authority id,
 * suspends view redraw and resets the per-solution maps. SolveInstance resolves one action per
 * item and records in the static _Content table which ids stay active and which are discarded.
 * AfterSolveInstance waits for meshing tasks and restores redraw. When the Grasshopper solution
 * ends, or the Rhino undo recording ends, CleanupContent purges tracked items of activated caches
 * that no run marked as active.
 */
using Eto.Drawing;
using Eto.Forms;
using Eto.Forms.ThemedControls;
using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.GUI.Gradient;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Params;
using IOComponents.Rhinoceros.Cache.Params;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.DocObjects.Tables;
using Rhino.Geometry;
using Rhino.Render;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace IOComponents.Rhinoceros.Cache {
  public class Component_ContentCache : ZuiComponent, IGH_TaskCapableComponent, IGH_BakeAwareObject {
    #region Variables
    /// <summary>
    /// SolveInstance reads these definitions as inputs[0], inputs[1] and inputs[2] by advancing an
    /// index, so they must stay in the order Name, Content, Action.
    /// </summary>
    static readonly ParamDefinition[] inputs = new ParamDefinition[] {
      new ParamDefinition(new Param_String {
        Name = "Name",
        NickName = "N",
        Description = "Cache name"
      }, ParamRelevance.Tertiary),
      new ParamDefinition(new Param_ModelContent {
        Name = _Content_,
        NickName = _Content_.Substring(0, 1),
        Description = "Content to cache",
        Optional = true,
        Access = GH_ParamAccess.list
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelAction {
        Name = _Action_,
        NickName = _Action_.Substring(0, 1),
        Description = ActionDescription(ModelAction.Type.Push),
        Access = GH_ParamAccess.list,
        Optional = true
      }, ParamRelevance.Secondary)
    };

    /// <summary>
    /// SolveInstance advances an output index through these definitions, and its final TrySetData
    /// calls assume the order Name, Content, Result.
    /// </summary>
    static readonly ParamDefinition[] outputs = {
      new ParamDefinition(new Param_String {
        Name = "Name",
        NickName = "N",
        Description = "Cache name"
      }, ParamRelevance.Tertiary),
      new ParamDefinition(new Param_ModelContent {
        Name = _Content_,
        NickName = _Content_.Substring(0, 1),
        Description = "Input content",
        Access = GH_ParamAccess.list
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_ModelContent {
        Name = _Result_,
        NickName = _Result_.Substring(0, 1),
        Description = "Resulting content",
        Access = GH_ParamAccess.list,
        ExpireOnChange = true
      }, ParamRelevance.Primary)
    };

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    /// <summary>
    /// These names serve as parameter names and also as lookup keys for IndexOfInputParam and
    /// IndexOfOutputParam throughout the class. _Action_ is also the storage key for DefaultAction,
    /// so renaming one changes both lookup and persistence.
    /// </summary>
    const string _Action_ = "Action";
    const string _Content_ = "Content";
    const string _Result_ = "Result";

    /// <summary>
    /// Records whether Param_ActionChanged is already subscribed to the current Action input.
    /// Without it, each VariableParameterMaintenance call would add another handler.
    /// </summary>
    bool Param_ActionChangedEnabled;

    public override Grasshopper.Kernel.GH_Exposure Exposure { get; } = Grasshopper.Kernel.GH_Exposure.primary;

    public override Guid ComponentGuid => new Guid("{1FAE4C7A-D84A-4F04-8400-179E13193381}");

    /// <summary>
    /// A null CurrentAction, or any action not listed, falls back to the ContentCache SVG icon.
    /// </summary>
    protected override System.Drawing.Bitmap Icon => CurrentAction is ModelAction.Type action ?
      action switch {
        ModelAction.Type.Purge => Properties.Resources.PurgeContent_24x24,
        ModelAction.Type.Pull => Grasshopper.My.Resources.Res_ObjectIcons.Param_ReadCache_24x24,
        ModelAction.Type.Push => Grasshopper.My.Resources.Res_ObjectIcons.Param_WriteCache_24x24,
        ModelAction.Type.Bake => Grasshopper.Instances.BakeIcon24,
        _ => BitmapExtension.LoadSVG("ContentCache")
      } : BitmapExtension.LoadSVG("ContentCache");

    /// <summary>
    /// Returns null while the component is not in a document. Without an Action input it returns
    /// DefaultAction. With an Action input it maps False to Pull and True to DefaultAction, the
    /// same rules SolveInstance applies to each value. If that input is not a Param_ModelAction,
    /// the result stays null.
    /// </summary>
    ModelAction.Type? CurrentAction {
      get {
        ModelAction.Type? currentAction = default;
        if (OnPingDocument() is GH_Document owner) {
          int actionIndex = Params.IndexOfInputParam(_Action_);
          if (actionIndex < 0)
            currentAction = DefaultAction;
          else if(Params.Input[actionIndex] is Param_ModelAction param) {
            currentAction = param?.CurrentActionType;
            if (currentAction == ModelAction.Type.False)
              currentAction = ModelAction.Type.Pull;
            else if (currentAction == ModelAction.Type.True)
              currentAction = DefaultAction;
          }
        }
        return currentAction;
      }
    }

    public override IEnumerable<string> Keywords => new string[] { "Cache", "Purge", "Push", "Pull", "Bake" };

    /// <summary>
    /// Stored through SetValue under the _Action_ key as an int and restored in ValuesChanged. It
    /// also replaces a True action value and fills in for a button press when the Action input has
    /// no values.
    /// </summary>
    public ModelAction.Type DefaultAction { get; private set; } = ModelAction.Type.Push;

    /// <summary>
    /// When true, the push context receives the cache name so it can use it for the pushed content.
    /// It is toggled from the menu, which enables the item only while a Name input exists.
    /// </summary>
    bool BranchNames { get; set; } = false;

    bool GroupGeometry { get; set; } = false;

    /// <summary>
    /// Holds the authority parts joined by colons inside braces, for example parts "a" and "b" give
    /// "{a:b}". It is null when the document reports no authority. It serves as the cache key when
    /// no Name is given, and it marks the default name that the viewport label hides.
    /// </summary>
    string _AuthorityId;

    (RhinoDoc Document, bool Redraw)? Current = null;
    #endregion
    #region IGH_TaskCapableComponent
    /// <summary>
    /// When set, CreateObjectMeshes runs render meshing on background tasks, and AfterSolveInstance
    /// waits for those tasks.
    /// </summary>
    bool IGH_TaskCapableComponent.UseTasks { get; set; }

    /// <summary>
    /// While true, SolveInstance only disables gap logic and returns, so no document work happens
    /// in that pass.
    /// </summary>
    bool IGH_TaskCapableComponent.InPreSolve { get; set; }

    void IGH_TaskCapableComponent.RequestTaskCancellation() {
    }
    #endregion
    #region Content
    /// <summary>
    /// Runtime serial numbers of objects already sent for meshing in this solution. They keep an
    /// object from being meshed twice, for example block geometry shared by several instances.
    /// Cleared in AfterSolveInstance.
    /// </summary>
    readonly HashSet<uint> _TaskSerials = new HashSet<uint>();
    /// <summary>
    /// Meshing tasks started during the solution. AfterSolveInstance waits for all of them before
    /// it restores redraw.
    /// </summary>
    readonly List<Task> _Tasks = new List<Task>();

    /// <summary>
    /// Returns, for one cache key, an array indexed by content type that maps each branch number to
    /// its items. It returns null when the document has no cache under that key. The static table
    /// and its cleanup hooks are created lazily, and activate marks the cache so that
    /// CleanupContent later purges whatever in it was not kept.
    /// </summary>
    SortedList<int, IList<(object Content, int Branch)>>[] CurrentContent(RhinoDoc doc, string authority, bool activate) {
      if (_Content is null) {
        // Only while an undo record is open does cleanup wait for the end of that recording. The
        // serial is remembered so UndoRedoEvent can ignore other documents.
        if (doc.UndoRecordingIsActive) {
          _DocumentSerial = doc.RuntimeSerialNumber;
          Rhino.Commands.Command.UndoRedo += UndoRedoEvent;
        }
        // Subscribed once per table lifetime. SolutionEnd unsubscribes and CleanupContent nulls
        // the table, so the next solution subscribes again.
        OnPingDocument().SolutionEnd += SolutionEnd;
        _Content = new Dictionary<RhinoDoc, TrackedContent>();
      }
      // Tracked content is gathered once per document per solution. Items pushed later in the same
      // solution do not show up in this snapshot.
      if (!_Content.TryGetValue(doc, out var content))
        _Content.Add(doc, content = new TrackedContent(ModelContentTracking.CollectTrackedContent(doc, false)));
      if (!content.Caches.TryGetValue(authority, out var contentCache))
        return null;
      // The updated entry is written back into the dictionary so the Activated flag is what
      // CleanupContent reads later.
      if(activate && !contentCache.Activated) {
        contentCache.Activated = true;
        content.Caches[authority] = contentCache;
      }
      return contentCache.Table;
    }

    /// <summary>
    /// Collects cache names from every branch of the Name input, ignoring non-string items and
    /// collapsing duplicates. Without a Name input it falls back to _AuthorityId. It returns null
    /// when neither is available, and an empty set when the Name input holds no strings.
    /// </summary>
    ISet<string> CurrentNameSet() {
      HashSet<string> nameSet = null;
      int cacheNameIndex = Params.IndexOfInputParam("Name");
      if (cacheNameIndex >= 0)
        nameSet = new HashSet<string>(Params.Input[cacheNameIndex]
          .VolatileData.AllData(true)
          .OfType<GH_String>()
          .Select(x => x.Value));
      else if (!string.IsNullOrEmpty(_AuthorityId))
        nameSet = new HashSet<string> { _AuthorityId };
      return nameSet;
    }

    /// <summary>
    /// Enumerates the document content tracked by the current cache names.
    /// </summary>
    /// <param name="document"></param>
    /// <returns>All trackeable document content with the given names</returns>
    IEnumerable<object> CurrentContent(RhinoDoc document) {
      // The enumeration is deferred, so the names and document tables are read only when a caller
      // iterates. A null document or an empty name set yields nothing.
      if (document is not null) {
        var names = CurrentNameSet();
        if (names?.Count > 0) {
          foreach (var item in document.Manifest) {
            // Deleted and reference (worksession or linked) manifest items are skipped, so only
            // content owned by this document is reported.
            if (!item.IsDeleted && !item.IsReference && names.Any(name => ModelContentTracking.IsTrackedBy(item, name)))
              yield return item;
          }
          foreach (var item in document.RenderMaterials) {
            if (!item.IsReference() && names.Any(name => ModelContentTracking.IsTrackedBy(item, name)))
              yield return item;
          }
          foreach (var item in document.Views) {
            if (names.Any(name => ModelContentTracking.IsTrackedBy(item, name)))
              yield return item;
          }
        }
      }
    }
    #endregion
    #region Preview
    public override bool IsPreviewCapable => true;
    BoundingBox? _ClipBox;
    /// <summary>
    /// Both cached boxes are dropped so the next ClippingBox read recomputes them from current
    /// output data.
    /// </summary>
    public override void ExpirePreview(bool redraw) {
      _ClipBox = default;
      _CacheBox = default;
      base.ExpirePreview(redraw);
    }

    public override BoundingBox ClippingBox {
      get {
        // Computed lazily in two stages. _CacheBox receives the union of the Result output only,
        // and _ClipBox then adds the Content output. Because of this, _CacheBox is meaningful only
        // after ClippingBox has been read, which the draw methods do first.
        if (_ClipBox is null) {
          var bbox = BoundingBox.Empty;
          int resultIndex = Params.IndexOfOutputParam(_Result_);
          if (resultIndex >= 0) {
            foreach (var value in Params.Output[resultIndex].VolatileData.AllData(true).OfType<IGH_PreviewData>())
              bbox.Union(value.ClippingBox);
          }
          _CacheBox = bbox;

          int contentIndex = Params.IndexOfOutputParam(_Content_);
          if (contentIndex >= 0) {
            foreach (var value in Params.Output[contentIndex].VolatileData.AllData(true).OfType<IGH_PreviewData>())
              bbox.Union(value.ClippingBox);
          }
          _ClipBox = bbox;
        }
        return _ClipBox.Value;
      }
    }

    static DisplayMaterial _CacheMaterial;
    static DisplayMaterial CacheMaterial {
      get {
        // The shared material is rebuilt whenever the locked object color setting changes, so the
        // preview follows the user's appearance settings.
        if (_CacheMaterial is null || _CacheMaterial.Diffuse != ApplicationSettings.AppearanceSettings.LockedObjectColor)
          _CacheMaterial = GH_Material.CreateStandardMaterial(ApplicationSettings.AppearanceSettings.LockedObjectColor);
        return _CacheMaterial;
      }
    }
    BoundingBox? _CacheBox;
    public override void DrawViewportWires(IGH_PreviewArgs args) {
      // Content wires are always drawn. Result wires, the cache box and the name label are drawn
      // only while the component is selected and the Result output exists.
      if (ClippingBox.IsValid) {
        // An identity model transform is pushed so previews draw in world coordinates. It is
        // popped at the end of this block.
        args.Display.PushModelTransform(Transform.Identity);
        int lineThickness = args.DefaultCurveThickness;
        int contentIndex = Params.IndexOfOutputParam(_Content_);
        if (contentIndex >= 0) {
          // The selection state comes from the top-level attributes, so content previews highlight
          // together with the component.
          var wargs = new GH_PreviewWireArgs(args, Attributes.GetTopLevel.Selected, preview: true);
          foreach (var value in Params.Output[contentIndex].VolatileData.AllData(true).OfType<IGH_PreviewData>())
            value.DrawViewportWires(wargs);
        }
        if (Attributes.Selected) {
          var cacheBox = _CacheBox ?? BoundingBox.Empty;
          int resultIndex = Params.IndexOfOutputParam(_Result_);
          if (resultIndex >= 0 && cacheBox.IsValid) {
            // Inflate cacheBox
            var diag = cacheBox.Diagonal;
            // Grows the box by 1% of its diagonal on every side so the dashed outline does not
            // overlap the geometry. For example, a diagonal of 100 units inflates by 1 unit.
            cacheBox.Inflate(diag.Length * 0.01);
            // Screen metrics
            double screenScale = 1;
            // screenScale is the pixels per world unit at the box center. Dividing pixel sizes by
            // it keeps the corner marks and the label at a constant screen size whatever the zoom.
            args.Viewport.GetWorldToScreenScale(cacheBox.Center, out screenScale);
            // In shaded modes a first pass draws in the locked color with depth testing and
            // writing off, so hidden parts of the cache stay visible through other geometry. The
            // second pass then draws normally on top.
            if (args.Display.DisplayPipelineAttributes.ShadingEnabled) {
              var feedbackColor = ApplicationSettings.AppearanceSettings.LockedObjectColor;
              var wargs = new GH_PreviewWireArgs(args.Viewport, args.Display, feedbackColor, args.DefaultCurveThickness);
              args.Display.PushDepthWriting(false);
              args.Display.PushDepthTesting(false);
              foreach (var value in Params.Output[resultIndex].VolatileData.AllData(true).OfType<IGH_PreviewData>())
                value.DrawViewportWires(wargs);
              foreach (var line in cacheBox.GetEdges() ?? Enumerable.Empty<Line>())
                args.Display.DrawPatternedLine(line.From, line.To, feedbackColor, 0b1111_0000, 1);
              // A corner length of 10 divided by screenScale, times DpiScale, is about 10 pixels
              // scaled for high-DPI displays.
              args.Display.DrawBoxCorners(cacheBox, feedbackColor, 10 / screenScale * args.Display.DpiScale, lineThickness * 2);
              args.Display.PopDepthTesting();
              args.Display.PopDepthWriting();
            }

            {
              var feedbackColor = ApplicationSettings.AppearanceSettings.FeedbackColor;
              var wargs = new GH_PreviewWireArgs(args.Viewport, args.Display, feedbackColor, args.DefaultCurveThickness);
              foreach (var value in Params.Output[resultIndex].VolatileData.AllData(true).OfType<IGH_PreviewData>())
                value.DrawViewportWires(wargs);
              foreach (var line in cacheBox.GetEdges() ?? Enumerable.Empty<Line>())
                args.Display.DrawPatternedLine(line.From, line.To, feedbackColor, 0b1111_0000, 1);
              args.Display.DrawBoxCorners(cacheBox, feedbackColor, 10 / screenScale * args.Display.DpiScale, lineThickness * 2);
              var nameMap = CurrentNameSet();
              if (nameMap.Count > 0) {
                // The label is drawn only when the names differ from the implicit authority name,
                // that is, with several names or with one name other than _AuthorityId.
                if (nameMap.Count > 1 || nameMap.First() != _AuthorityId) {
                  var c = ApplicationSettings.AppearanceSettings.LockedObjectColor;
                  // Up to three names are listed and the rest are summarized. For example, five
                  // names show three lines plus "2 more…".
                  string name = string.Join(Environment.NewLine, nameMap.Take(3));
                  if (nameMap.Count > 3)
                    name += Environment.NewLine + $"{nameMap.Count - 3} more…";
                  // One name gives height 10. Any larger count gives 5, because 10/2 = 5, 10/3
                  // rounds up to the minimum of 5, and counts from 4 up are capped at 10/4 = 2.5,
                  // which is also raised to 5.
                  var height = Math.Max(5d, 10d / Math.Min(4, nameMap.Count));
                  using var text = new TextEntity() {
                    Plane = new Plane(cacheBox.Center + Vector3d.ZAxis * cacheBox.Diagonal.Z * 0.55, Vector3d.XAxis, Vector3d.YAxis),
                    TextHorizontalAlignment = TextHorizontalAlignment.Center,
                    TextVerticalAlignment = TextVerticalAlignment.Middle,
                    TextOrientation = TextOrientation.InView,
                    TextHeight = height / screenScale * args.Display.DpiScale,
                    PlainText = name,
                    MaskEnabled = true,
                    MaskFrame = DimensionStyle.MaskFrame.CapsuleFrame,
                    MaskOffset = height / screenScale * args.Display.DpiScale * 0.25d,
                    MaskColorSource = DimensionStyle.MaskType.MaskColor,
                    MaskColor = c
                  };
                  // The text is white on a dark mask color and black on a light one, judged by
                  // brightness below 0.5.
                  args.Display.DrawText(text, c.GetBrightness() < 0.5f ? System.Drawing.Color.White : System.Drawing.Color.Black);
                }
              }
            }
          }
        }
        args.Display.PopModelTransform();
      }
    }

    public override void DrawViewportMeshes(IGH_PreviewArgs args) {
      var clipBox = ClippingBox;
      if (clipBox.IsValid) {
        int resultIndex = Params.IndexOfOutputParam(_Result_);
        // Result meshes are shaded with the shared locked-color material only while the component
        // is selected. Content meshes below use the standard selected or unselected shade
        // material.
        if (resultIndex >= 0 && Attributes.Selected) {
          var cacheBox = _CacheBox ?? BoundingBox.Empty;
          if (cacheBox.IsValid) {
            var margs = new GH_PreviewMeshArgs(args, Attributes.Selected, preview: true, CacheMaterial);
            foreach (var value in Params.Output[resultIndex].VolatileData.AllData(true).OfType<IGH_PreviewData>())
              value.DrawViewportMeshes(margs);
          }
        }
        int contentIndex = Params.IndexOfOutputParam(_Content_);
        if (contentIndex >= 0) {
          var shadeMaterial = Attributes.Selected ? args.ShadeMaterial_Selected : args.ShadeMaterial;
          foreach (var value in Params.Output[contentIndex].VolatileData.AllData(true).OfType<IGH_PreviewData>())
            value.DrawViewportMeshes(new GH_PreviewMeshArgs(args, Attributes.Selected, preview: true, shadeMaterial));
        }
      }
    }
    #endregion
    #region IGH_VariableParameterComponent
    public override IGH_Param CreateParameter(GH_ParameterSide side, int index) {
      if (base.CreateParameter(side, index) is IGH_Param param) {
        // Adding an output whose name matches an input definition, such as Name or Content, also
        // registers the matching input at that definition's position. Result has no input
        // definition, so it never gets a twin.
        if (side == GH_ParameterSide.Output && Params.IndexOfInputParam(param.Name) < 0) {
          int inputIndex = IndexOf(Inputs, param.Name);
          if (inputIndex >= 0)
            Params.RegisterInputParam(CreateTwin(Inputs[inputIndex].Param), inputIndex);
        }
        return param;
      }
      return null;
    }

    public override bool DestroyParameter(GH_ParameterSide side, int index) {
      // Removing an input also removes any output that has the same name, keeping the Name and
      // Content pairs in step.
      if (base.DestroyParameter(side, index)) {
        if (side == GH_ParameterSide.Input) {
          int outputIndex = Params.IndexOfOutputParam(Params.Input[index].Name);
          if (outputIndex >= 0)
            Params.UnregisterOutputParameter(Params.Output[outputIndex]);
        }
        return true;
      }
      return false;
    }

    public override void VariableParameterMaintenance() {
      base.VariableParameterMaintenance();
      // The action description and icon are refreshed because the set of parameters may now
      // include or lack the Action input.
      UpdateActionDescription();
      DestroyIconCache();
      int actionIndex = Params.IndexOfInputParam(_Action_);
      if (actionIndex >= 0 && Params.Input[actionIndex] is IGH_Param action) {
        // A new Action input gets exactly one ObjectChanged handler.
        if (!Param_ActionChangedEnabled) {
          action.ObjectChanged += Param_ActionChanged;
          Param_ActionChangedEnabled = true;
        }
        return;
      }
      // Without an Action input the flag is cleared, so an Action input added later is subscribed
      // again.
      Param_ActionChangedEnabled = false;
    }
    #endregion
    #region GH_Component protected
    public override void AddedToDocument(GH_Document document) {
      // Parameters named "Pattern" and "Cache" are renamed to the current names so that name-based
      // lookups in this class find them.
      if (Params.Input.FirstOrDefault(x => x.Name == "Pattern") is IGH_Param p)
        p.Name = _Action_;

      if (Params.Output.FirstOrDefault(x => x.Name == "Cache") is IGH_Param r)
        r.Name = _Result_;

      base.AddedToDocument(document);
    }

    public override void RemovedFromDocument(GH_Document document) {
      base.RemovedFromDocument(document);
    }

    /// <summary>
    /// Reloads the persisted settings. The keys must match those passed to SetValue in the menu
    /// handlers.
    /// </summary>
    protected override void ValuesChanged() {
      base.ValuesChanged();

      ((IGH_TaskCapableComponent)this).UseTasks = GetValue(nameof(IGH_TaskCapableComponent.UseTasks), ((IGH_TaskCapableComponent)this).UseTasks);
      DefaultAction = (ModelAction.Type)GetValue(_Action_, (int)DefaultAction);
      BranchNames = GetValue(nameof(BranchNames), BranchNames);
      GroupGeometry = GetValue(nameof(GroupGeometry), GroupGeometry);
      UpdateActionDescription();
      DestroyIconCache();
    }

    public override void DocumentContextChanged(GH_Document document, GH_DocumentContext context) {
      base.DocumentContextChanged(document, context);
    }

    /// <summary>
    /// Reading requires the Grasshopper document to allow reading the given Rhino document. A null
    /// target gives false.
    /// </summary>
    static bool CanRead(RhinoDoc source, GH_Document target) => target?.CanRead(source) == true;

    /// <summary>
    /// Writing also requires CanRun, so an allowed document still cannot be modified while another
    /// command or a get prompt is active.
    /// </summary>
    static bool CanWrite(GH_Document source, RhinoDoc target) =>
      source?.CanWrite(target) == true && CanRun(source, target);

    /// <summary>
    /// When a command stack exists, it walks up to the top-level Grasshopper document. If the
    /// innermost command is not the one this document runs as, modification is allowed only when
    /// the document has its own private undo record. Otherwise modification is refused while Rhino
    /// is inside a RhinoGet prompt.
    /// </summary>
    static bool CanRun(GH_Document source, RhinoDoc target) {
      var commandStack = Rhino.Commands.Command.GetCommandStack();
      if (commandStack is not null) {
        // Look for top level component if present
        while (source?.Owner?.OwnerDocument() is GH_Document parent)
          source = parent;
        if (commandStack.Last() != (source?.RunningAsCommand()?.Id ?? Guid.Empty))
          return source.HasPrivateUndoRecord;
      }
      return !Rhino.Input.RhinoGet.InGet(target);
    }

    protected override void BeforeSolveInstance() {
      base.BeforeSolveInstance();
      UpdateActionDescription();
      DestroyIconCache();
      // The authority id and the redraw suspension are set together. The previous redraw state
      // stored in Current is restored in AfterSolveInstance.
      if (OnPingDocument() is GH_Document doc && ModelContentTracking.TryGetAuthority(doc, this, out var authority)) {
        _AuthorityId = $"{{{string.Join(":", authority)}}}";
        if (doc.RhinoDocument is RhinoDoc rhinoDoc) {
          Current = (rhinoDoc, rhinoDoc.Views.RedrawEnabled);
          rhinoDoc.Views.RedrawEnabled = false;
        }
      } else
        _AuthorityId = null;
      // Both maps live for a single solution. The branch counter must restart at zero on each
      // solve so repeated runs line up with the same cache branches.
      _BranchMap = new Dictionary<string, int>();
      _ActiveObjectMap = PushContentContext.CreateObjectMap();
    }

    /// <summary>
    /// Flow for each iteration. Read the name, content and actions and normalize the actions. If
    /// the Rhino document is readable, either query the cache when no content is given, or push
    /// each content item with its action. Then set the outputs. Any exception becomes an error
    /// message instead of aborting the solution.
    /// </summary>
    protected override void SolveInstance(IGH_DataAccess DA) {
      if (((IGH_TaskCapableComponent)this).InPreSolve) {
        DA.DisableGapLogic();
        return;
      }
      int inputIndex = 0;
      int outputIndex = 0;
      var currentDoc = Current is var current ? current?.Document : default;
      var solution = OnPingDocument();
      try {
        // A failed read returns before any output is set for this iteration.
        if (!this.TryGetData(DA, inputs[inputIndex++].Param.Name, out string cacheName))
          return;
        if (cacheName is not null && !ModelComponent.IsValidComponentName(cacheName)) {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{cacheName}' is not a valid cache name.");
          return;
        }
        // An explicit name selects its own cache. Otherwise the component's authority id
        // identifies the cache.
        string cacheKey = cacheName ?? _AuthorityId;

        if (!this.TryGetDataList(DA, inputs[inputIndex++].Param.Name, out List<IGH_ModelContentData> sources))
          return;

        this.GetDataList(DA, inputs[inputIndex++].Param.Name, out ModelAction.Type?[] values);
        // With no action values, clicking the component button runs DefaultAction once. Otherwise
        // an empty array means no action, and items are only pulled or kept.
        if (values is null)
          values = (Attributes as CustomAttributes).Pressed ? new ModelAction.Type?[] { DefaultAction } : Array.Empty<ModelAction.Type?>();

        // Normalizes each value: False becomes Pull and True becomes DefaultAction. For example,
        // True with DefaultAction Bake gives Bake. Values outside the enum produce a warning and
        // become null, which acts as no action.
        for (int i = 0; i < values.Length; ++i) {
          if(values[i] is ModelAction.Type action) {
            switch (action) {
              case ModelAction.Type.False:
                values[i] = ModelAction.Type.Pull;
                continue;
              case ModelAction.Type.True:
                values[i] = DefaultAction;
                continue;
            }
            if(!Enum.IsDefined(typeof(ModelAction.Type), values[i])) {
              AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{values[i]}' is not a valid action type.");
              values[i] = default;
            }
          }
        }

        int resultIndex = Params.IndexOfOutputParam(_Result_);

        // Pulled results are collected only when the Result output exists, which skips the pull
        // work when it is absent.
        var targets = resultIndex >= 0 ? new List<IGH_ModelContent>() : default;

        if (CanRead(currentDoc, solution)) {
          using var sync = ModelManifest.SynchronizedScope(true);
          // When writing is not allowed, every action is dropped. The warning appears only if the
          // block comes from a running command and a Push or Purge was requested.
          if (!CanWrite(solution, currentDoc)) {
            if (!CanRun(solution, currentDoc) && values.Any(x => x == ModelAction.Type.Push || x == ModelAction.Type.Purge))
              AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Can't modify the document while other command is running.");
            values = Array.Empty<ModelAction.Type?>();
          }
          // Query mode: with no content input, this branch sets all outputs itself and returns
          // early.
          if (sources is null) {
            this.TrySetData(DA, outputs[outputIndex++].Param.Name, () => cacheName);
            this.TrySetDataList(DA, outputs[outputIndex++].Param.Name, () => sources);
            #region Query
            GH_Structure<ModelContent> query = default;
            var queryPath = new GH_Path();
            if (resultIndex >= 0) {
              // Result data goes under the Result target path. When a Name input exists, the item
              // index is appended so each name gets its own set of branches.
              queryPath = new GH_Path(DA.ParameterTargetPath(resultIndex));
              if (Params.IndexOfInputParam("Name") >= 0)
                queryPath = queryPath.AppendElement(DA.ParameterTargetIndex(resultIndex));
              query = new GH_Structure<ModelContent>();
            }
            // The cache is activated for cleanup only when some action was requested. A bare query
            // never causes purging.
            var content = CurrentContent(currentDoc, cacheKey, activate: values.Any(x => x.HasValue));
            for (int branch = ContentBranch.BranchCount(content), b = 0, branchPath = 0; b < branch; ++b, ++branchPath) {
              // Flattens every content type of branch b, keeps only top-level entries (Branch 0),
              // converts them to ModelContent and pairs them with the action values using
              // ZipOrLast.
              foreach (var item in new ContentBranch(content, cacheKey, b).ContentStream.SelectMany(x => x.Cast<(object Content, int Branch)>()).Where(x => x.Branch == 0).Select(x => ModelContent.Cast(x.Content)).OfType<ModelContent>().ZipOrLast(values, (Pushed, Action) => (Pushed, Action))) {
                var pushed = item.Pushed;
                if(pushed is not null) {
                  // Purge queues the item for deletion and Bake detaches it from tracking. Any
                  // other action, including none, marks it active so cleanup keeps it.
                  switch (item.Action) {
                    case ModelAction.Type.Purge:
                      DiscardContent(currentDoc, pushed.Id.Value);
                      break;
                    case ModelAction.Type.Bake:
                      BakeContent(currentDoc, pushed.Id.Value);
                      break;
                    default:
                      KeepContent(currentDoc, pushed.Id.Value);
                      break;
                  }
                  // Purged or deleted items still add a null entry, which keeps positions in the
                  // Result branch aligned.
                  if (item.Action == ModelAction.Type.Purge || pushed.Attribs.Deleted)
                    pushed = default;
                }
                query?.Append(pushed, queryPath.AppendElement(branchPath));
              }
            }
            // An empty query still produces one empty branch, so the Result tree has a defined
            // path.
            if (query?.IsEmpty == true)
              query.EnsurePath(queryPath.AppendElement(0));
            if (resultIndex >= 0)
              DA.SetDataTree(resultIndex, query);
            #endregion
            return;
          } else {
            #region Push / Pull
            // Counts the iterations that use this cache key in the current solution. The first
            // gets 0 and later ones 1, 2 and so on, so iteration n always matches branch n of the
            // stored cache.
            _ = _BranchMap.TryGetValue(cacheKey, out int cacheIndex) ?
              _BranchMap[cacheKey] = ++cacheIndex : _BranchMap[cacheKey] = cacheIndex = 0;

            // The cache is activated only for Push or Purge. Bake and Pull alone do not make
            // unreferenced content eligible for cleanup.
            var branch = new ContentBranch(CurrentContent(currentDoc, cacheKey, activate:values.Any(x => x == ModelAction.Type.Push || x == ModelAction.Type.Purge)), cacheKey, cacheIndex);
            if (sources is not null) {
              // Only tested when a mesh could appear
              var meshingParameters = currentDoc.Views.GetStandardRhinoViews().Any(x => x.DisplayPipeline.DisplayPipelineAttributes.ShadingEnabled)?
                currentDoc.GetCurrentMeshingParameters() : default;

              try {
                int inputCount = -1;
                (Attributes as ZuiAttributes).StartProgressMeter(Math.Max(sources.Count, values.Length), null);

                // Content ids claimed by the inputs themselves. The check below uses them so that
                // reuse of an old id never takes an object another input refers to.
                var usedNames = new HashSet<string>(sources
                  .OfType<IGH_ModelContent>().Select(x => x.ContentId)
                  .OfType<string>());
                foreach (var (Content, Action) in sources.ZipOrLast(values, (Content, Action) => (Content, Action))) {
                  ++inputCount;
                  IGH_ModelContent target = default;
                  // Items that are not model content, or that are deleted, skip the push and add a
                  // null target.
                  if (Content is IGH_ModelContent content && content is ModelContent modelContent && !modelContent.Attribs.Deleted) {
                    var enabledType = content.ContentEnabler.ContentType;
                    var items = branch.ContentStream[(int)enabledType];
                    // A cursor for each content type walks through the branch, so the k-th input
                    // of a type lines up with the k-th cached item of that type.
                    int index = branch.ContentIndex[(int)enabledType]++;
                    // Only objects and layers reuse an existing id, so a push replaces the earlier
                    // item in place instead of adding a new one.
                    var oldId = (enabledType == ContentType.Object || enabledType == ContentType.Layer) &&
                      index < items.Count ?
                      ((RhinoObject) items[index].Content).Id : Guid.Empty;
                    if (oldId.ToString() is string oldName && oldName != content.ContentId && usedNames.Contains(oldName))
                      oldId = Guid.Empty;
                    var attributes = PushContentContext.CreateObjectAttributes(oldId);
                    var objectMap = _ActiveObjectMap;
                    // Tracking info is attached only when the action ranks at or above Push in the
                    // enum order. Otherwise the content is written without cache tracking.
                    var trackInfo = Action >= ModelAction.Type.Push ?
                      branch.TrakingId.With(default, default, inputCount, default, default) :
                      ModelContentEnabler.TrackInfo.Empty;
                    // Bake may add or set, Push may also replace or delete, and every other action
                    // may only add or replace.
                    var context = ((PushContentContext) (Action switch {
                      ModelAction.Type.Bake => PushContentPermissions.AddSet,
                      ModelAction.Type.Push => PushContentPermissions.AddReplaceSetDelete,
                      _ => PushContentPermissions.AddOrReplace
                    })).Content(objectMap, this, trackInfo, BranchNames ? cacheName : default, currentDoc, attributes);
                    if (content.PushContent(context, out var execute)) {
                      // A GUID in braced "B" format means the push produced a document id. Any
                      // other string is a name, used below for named views and named construction
                      // planes.
                      if (Guid.TryParseExact(execute, "B", out var execId)) {
                        var sourceId = new ModelContentId(context.Target, execId);
                        if (sourceId.ContentId != Guid.Empty) {
                          switch (Action) {
                            case ModelAction.Type.Purge:
                              DiscardContent(sourceId.Document, sourceId.ContentId);
                              break;
                            case ModelAction.Type.Bake:
                              BakeContent(sourceId.Document, sourceId.ContentId);
                              break;
                            default:
                              KeepContent(sourceId.Document, sourceId.ContentId);
                              break;
                          }
                        }
                        // Render meshes are built for pushed or baked objects only when a shaded
                        // view exists, so the first shaded redraw has them ready.
                        if (Action >= ModelAction.Type.Push && enabledType == ContentType.Object && meshingParameters is not null
                          && currentDoc.Objects.FindId(sourceId.ContentId) is RhinoObject rhinoObject)
                          CreateObjectMeshes(rhinoObject, meshingParameters);
                        if (targets is not null) {
                          if (Action == ModelAction.Type.Purge)
                            target = default;
                          else {
                            // The result is read back from the document so Result shows what was
                            // actually written. Deleted results become null.
                            target = content.PullContent(sourceId);
                            if (target is ModelContent model && model.Attribs.Deleted)
                              target = default;
                          }
                        }
                      } else {
                        // Named views and named construction planes are deleted by the name the
                        // push returned.
                        if(Action == ModelAction.Type.Purge) {
                          switch(content) {
                            case ModelNamedView:
                              context.Target.NamedViews.Delete(context.Target.NamedViews.FindByName(execute));
                              break;
                            case ModelNamedConstructionPlane:
                              context.Target.NamedConstructionPlanes.Delete(context.Target.NamedConstructionPlanes.Find(execute));
                              break;
                          }
                          target = default;
                        } else if(targets is not null) {
                          switch(content) {
                            case ModelNamedView:
                              var nv = context.Target.NamedViews.FindByName(execute);
                              target = ModelNamedView.Cast(nv < 0 ? default : context.Target.NamedViews[nv]);
                              break;
                            case ModelNamedConstructionPlane:
                              var np = context.Target.NamedConstructionPlanes.Find(execute);
                              target = ModelNamedConstructionPlane.Cast(np < 0 ? default : context.Target.NamedConstructionPlanes[np]);
                              break;
                          }
                        }
                      }
                    }
                    if (context.Messages.Any()) {
                      // A message is built only when the push context reported reasons. A reason
                      // with severity above 1 raises the level to Error.
                      var level = GH_RuntimeMessageLevel.Blank;
                      string message = string.Empty;
                      // A null action is reported as "pull".
                      var actionType = (Action ?? ModelAction.Type.Pull).ToString().ToLower();
                      level = GH_RuntimeMessageLevel.Warning;
                      message = resultIndex > 0 ? $"Failed to {actionType} {Content.ToString()} at {DA.ParameterTargetPath(resultIndex)} ({inputCount})" :
                        $"Failed to {actionType} {Content.ToString()} at {{{RunCount - 1}}} ({inputCount})";
                      foreach (var reason in context.Messages) {
                        if (reason.Severity > 0)
                          level = GH_RuntimeMessageLevel.Warning;
                        if (reason.Severity > 1)
                          level = GH_RuntimeMessageLevel.Error;
                        message += $"{Environment.NewLine}{reason.Message}.";
                      }
                      if (level > 0)
                        AddRuntimeMessage(level, message);
                    }
                  }
                  // A target is added for every input, null included, so Result stays
                  // index-aligned with Content.
                  targets?.Add(target);
                  // A false return means the user cancelled from the progress meter, so the rest
                  // of the items are skipped.
                  if (!(Attributes as ZuiAttributes).UpdateProgressMeter(1, normalized: false)) {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Operation aborted by user.");
                    break;
                  }
                }
              } finally {
                (Attributes as ZuiAttributes).StopProgressMeter();
              }
            }
            #endregion
          }
        }

        // Fix reference table
        if (targets is not null) {
          // Each result's reference id is set to its runtime id in the current document where one
          // exists.
          foreach (var content in targets.OfType<ModelContent>()) {
            if (content.RuntimeId(currentDoc) is Guid id)
              content.ReferenceID = id;
          }
        }

        // Set data
        this.TrySetData(DA, outputs[outputIndex++].Param.Name, () => cacheName);
        this.TrySetDataList(DA, outputs[outputIndex++].Param.Name, () => sources);
        this.TrySetDataList(DA, outputs[outputIndex++].Param.Name, () => targets);
      } catch (Exception e) {
        // Any exception from the document operations becomes an error on the component.
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, e.Message);
      }
    }

    /// <summary>
    /// _ActiveObjectMap comes from PushContentContext and is shared by every push in one solution.
    /// _BranchMap holds the per-key iteration counter. Both are set up in BeforeSolveInstance and
    /// cleared in AfterSolveInstance.
    /// </summary>
    IDictionary<(string Name, IGH_ModelContent Content), string> _ActiveObjectMap;
    IDictionary<string, int> _BranchMap;

    /// <summary>
    /// For a block instance it recurses into the definition's objects. Other objects get render
    /// meshes only if they are meshable and have none yet. Invisible objects are skipped, and
    /// _TaskSerials stops repeated work.
    /// </summary>
    private void CreateObjectMeshes(RhinoObject rhinoObject, MeshingParameters meshParameters) {
      if (meshParameters is null)
        return;

      if (!_TaskSerials.Add(rhinoObject.RuntimeSerialNumber))
        return;

      if (rhinoObject is InstanceObject instance) {
        var definition = instance.InstanceDefinition;
        if (definition is not null) {
          if (!rhinoObject.Visible)
            return;
          for (int count = definition.ObjectCount, o = 0; o < count; o++)
            CreateObjectMeshes(definition.Object(o), meshParameters);
        }
      } else if (rhinoObject.IsMeshable(MeshType.Render) && rhinoObject.MeshCount(MeshType.Render, meshParameters) == 0) {
        if (!rhinoObject.Visible)
          return;
        // Extrusions are always meshed on the calling thread. Other objects go to a background
        // task only when parallel computing is on.
        if (((IGH_TaskCapableComponent)this).UseTasks && rhinoObject.ObjectType != ObjectType.Extrusion)
          _Tasks.Add(Task.Run(() => rhinoObject.CreateMeshes(MeshType.Render, meshParameters, false)));
        else
          rhinoObject.CreateMeshes(MeshType.Render, meshParameters, false);
      }
    }

    protected override void AfterSolveInstance() {
      _ActiveObjectMap = default;
      _BranchMap = default;
      _ClipBox = default;
      _CacheBox = default;
      try {
        // Waiting happens before redraw is restored, so views redraw with the meshes in place. The
        // finally block restores redraw even if a meshing task throws.
        Task.WaitAll(_Tasks.ToArray());
      } finally {
        _Tasks.Clear();
        _TaskSerials.Clear();
        if(Current is var current && current.HasValue) {
          current.Value.Document.Views.RedrawEnabled = current.Value.Redraw;
          Current = default;
        }
      }
      // The component message shows the resolved action only when an Action input exists.
      Message = Params.IndexOfInputParam(_Action_) >= 0 ? CurrentAction.ToString() : string.Empty;
      base.AfterSolveInstance();
    }
    #endregion
    #region Storage
    /// <summary>
    /// Serial number of the Rhino document whose undo recording end triggers cleanup. It is reset
    /// once that recording ends.
    /// </summary>
    uint _DocumentSerial;
    [System.Diagnostics.DebuggerDisplay("Count = {Caches.Count}")]
    readonly struct TrackedContent {
      public readonly Dictionary<string, ModelContentTracking.ContentCache> Caches;
      public readonly HashSet<Guid> Active;

      public TrackedContent(Dictionary<string, ModelContentTracking.ContentCache> caches) {
        Caches = caches;
        Active = new HashSet<Guid>();
      }
    }
    /// <summary>
    /// Static, so every instance of this component in a solution shares it. The first instance to
    /// call CurrentContent creates it and CleanupContent resets it to null.
    /// </summary>
    static Dictionary<RhinoDoc, TrackedContent> _Content;

    [System.Diagnostics.DebuggerDisplay("{TrakingId.CacheName,nq} {TrakingId.Branch}")]
    class ContentBranch {
      /// <summary>
      /// Number of content type slots, indexed by (int)ContentType. The content arrays passed in
      /// must have at least this many entries.
      /// </summary>
      const int ContentTypeCount = 18;

      public readonly ModelContentEnabler.TrackInfo TrakingId;
      public readonly IList<(object Content, int Branch)>[] ContentStream = new IList<(object Content, int Branch)>[ContentTypeCount];
      public readonly int[] ContentIndex = new int[ContentTypeCount];

      public ContentBranch(SortedList<int, IList<(object Content, int Branch)>>[] content, string authority, int branch) {
        TrakingId = ModelContentEnabler.TrackInfo.Empty.With(authority, branch, default, default, default);
        for (int type = 0; type < ContentTypeCount; ++type) {
          // A missing cache or branch becomes an empty array, so the push loop can index it
          // without null checks.
          if (content is null || !content[type].TryGetValue(branch, out ContentStream[type]))
            ContentStream[type] = Array.Empty<(object Content, int Branch)>();
        }
      }

      /// <summary>
      /// Determines the number of content branches contained by a given collection
      /// </summary>
      /// <param name="content"></param>
      /// <returns>Count of branches</returns>
      public static int BranchCount(SortedList<int, IList<(object Content, int Branch)>>[] content) {
        // Returns the highest branch key plus one across all types. For example, keys {0, 2} in
        // one type and {1} in another give 3. The last key is the largest because the lists are
        // sorted.
        if (content is null)
          return 0;
        int count = 0;
        for (int type = 0; type < ContentTypeCount; ++type) {
          var keys = content[type].Keys;
          if (keys.Count > 0) {
            int branch = keys[keys.Count - 1] + 1;
            if (branch > count)
              count = branch;
          }
        }
        return count;
      }
    }
    #endregion
    #region UI
    public override void CreateAttributes() => m_attributes = new CustomAttributes(this);

    /// <summary>
    /// Button attributes that drive the component when no Action input exists. Their Pressed state
    /// supplies DefaultAction in SolveInstance.
    /// </summary>
    class CustomAttributes : ExpireButtonAttributes {
      Component_ContentCache Owner => base.Owner as Component_ContentCache;

      public CustomAttributes(ZuiComponent owner) : base(owner) { }

      protected override string DisplayText {
        get {
          if (Owner.Params.IndexOfInputParam(_Action_) < 0) {
            // The button label names the default action, with " Content" added when the canvas
            // shows full names.
            return Owner.DefaultAction switch {
              ModelAction.Type.Purge => $"Purge{(CentralSettings.CanvasFullNames ? " Content" : string.Empty)}",
              ModelAction.Type.Pull => $"Pull{(CentralSettings.CanvasFullNames ? " Content" : string.Empty)}",
              ModelAction.Type.Push => $"Push{(CentralSettings.CanvasFullNames ? " Content" : string.Empty)}",
              ModelAction.Type.Bake => $"Bake{(CentralSettings.CanvasFullNames ? " Content" : string.Empty)}",
              _ => string.Empty,
            };
          }
          return string.Empty;
        }
      }

      protected override bool Visible {
        get {
          // With an Action input the button is hidden. Otherwise it shows when the Content input
          // has data or when a Result output exists.
          if (Owner.Params.IndexOfInputParam(_Action_) >= 0)
            return false;
          int contentIndex = Owner.Params.IndexOfInputParam(_Content_);
          if (contentIndex >= 0 && !Owner.Params.Input[contentIndex].VolatileData.IsEmpty)
            return true;
          int resultIndex = Owner.Params.IndexOfOutputParam(_Result_);
          if (resultIndex >= 0)
            return true;
          return false;
        }
      }

      public override void SetupTooltip(System.Drawing.PointF canvasPoint, GH_TooltipDisplayEventArgs e) {
        if (ButtonBounds.Contains(new System.Drawing.Point((int)Math.Round(canvasPoint.X), (int)Math.Round(canvasPoint.Y)))) {
          var isWriting = Owner.IsWriting;
          var isReading = Owner.IsReading;

          e.Title = DisplayText;
          e.Icon = Owner.Icon_24x24;

          // The wording says "input content" when the Content input has data and "cache content"
          // otherwise, for each default action.
          switch (Owner.DefaultAction) {
            case ModelAction.Type.Purge:
              if (Owner.IsWriting)
                e.Text = $"Click here to purge the input content from the Rhino model.";
              else
                e.Text = $"Click here to purge the cache content from the Rhino model.";
              break;
            case ModelAction.Type.Pull:
              if (Owner.IsWriting)
                e.Text = $"Click here to pull the input content from the Rhino model.";
              else
                e.Text = $"Click here to pull the cache content from the Rhino model.";
              break;
            case ModelAction.Type.Push:
              if (Owner.IsWriting)
                e.Text = $"Click here to push the input content into the Rhino model.";
              else
                e.Text = $"Click here to push the cache content into the Rhino model.";
              break;
            case ModelAction.Type.Bake:
              if (Owner.IsWriting)
                e.Text = $"Click here to bake the input content into the Rhino model.";
              else
                e.Text = $"Click here to bake the cache content into the Rhino model.";
              break;
          }
          if (Owner.Params.IndexOfOutputParam(_Result_) >= 0)
            e.Text += $"{Environment.NewLine}{Environment.NewLine}For a better performance remove the 'Result' output param.";
          return;
        }
        base.SetupTooltip(canvasPoint, e);
      }
    }

    /// <summary>
    /// The True line embeds the current default action, so UpdateActionDescription must rebuild
    /// this text whenever DefaultAction changes.
    /// </summary>
    static string ActionDescription(ModelAction.Type defaultAction) => "Supported values:" +
                                        Environment.NewLine + Environment.NewLine +
                                        "• Null → Nothing" +
                                        Environment.NewLine + Environment.NewLine +
                                        "• False → Pull content from the model" +
                                        Environment.NewLine +
                                        $"• True → Current Default Action ({defaultAction}){Environment.NewLine}" +
                                        Environment.NewLine +
                                        "• \"Purge\" → Purge content from the model" +
                                        Environment.NewLine +
                                        "• \"Pull\" → Pull content from the model" +
                                        Environment.NewLine +
                                        "• \"Push\" → Push content into the model" +
                                        Environment.NewLine +
                                        "• \"Bake\" → Bake content into the model" +
                                        Environment.NewLine +
                                        Environment.NewLine +
                                        "Connect a 'Value List' to have a more friendly picker.";

    void UpdateActionDescription() {
      int index = Params.IndexOfInputParam(_Action_);
      if (index >= 0)
        Params.Input[index].Description = ActionDescription(DefaultAction);
    }

    protected override void AppendAdditionalComponentMenuItems(ToolStripDropDown menu) {
      // Append usual multithreading item.
      var multithreaded = ((IGH_TaskCapableComponent)this).UseTasks ?
        Menu_AppendItem(menu, "Parallel computing", Menu_UseTaskClicked, Grasshopper.My.Resources.Res_MainMenu.Object_UseTasks_On_20x20, true, true) :
        Menu_AppendItem(menu, "Parallel computing", Menu_UseTaskClicked, Grasshopper.My.Resources.Res_MainMenu.Object_UseTasks_Off_20x20, true, false);
      // The parallel computing item is moved between the Enabled and Preview items.
      multithreaded.ToolTipText = "Assign all available processors to this component.";
      Menu_MoveItem(multithreaded, "Enabled", "Preview");

      base.AppendAdditionalComponentMenuItems(menu);

      // When no tracked content exists in the active document, the Bake and Select items are
      // disabled.
      bool consistency = !CurrentContent(Instances.ActiveRhinoDoc).Any();

      int indexPreview = -1;
      int index = 0;
      // The base "Bake…" item is replaced in place by one that calls BakeCache, and a "Select
      // geometry" item is inserted right after it. If the base menu has no Bake item, both are
      // appended at the end instead.
      foreach (var item in menu.Items) {
        if (item is ToolStripMenuItem menuItem &&
            menuItem.Text == "Bake…") {
          indexPreview = index;
          menu.Items.RemoveAt(index);
          var bake = new ToolStripMenuItem("Bake…", null, Menu_BakeClicked) {
            Image = menuItem.Image,
            Enabled = !consistency,
            Checked = false,
            ImageScaling = ToolStripItemImageScaling.SizeToFit,
          };
          menu.Items.Insert(index, bake);
          var select = new ToolStripMenuItem("Select geometry", null, Menu_SelectClicked) {
            Enabled = !consistency,
            Checked = false,
            ImageScaling = ToolStripItemImageScaling.SizeToFit,
          };
          menu.Items.Insert(index + 1, select);
          break;
        }
        ++index;
      }
      if (indexPreview < 0) {
        Menu_AppendItem(menu, "Bake…", Menu_BakeClicked, !consistency);
        Menu_AppendItem(menu, $"Select geometry", Menu_SelectClicked, !consistency);
        Menu_AppendSeparator(menu);
      }

      bool nameParam = Params.IndexOfInputParam("Name") >= 0;
      // Branch names is enabled only with a Name input and is checked according to the current
      // setting.
      Menu_AppendItem(menu, "Branch names", Menu_BranchNamesClicked, nameParam, BranchNames);

      int actionIndex = Params.IndexOfInputParam(_Action_);
      bool actionParam = actionIndex >= 0 && Params.Input[actionIndex] is IGH_Param param ? true : true;
      // Submenu for choosing DefaultAction, with the current choice checked.
      var defAction = Menu_AppendItem(menu, $"Default Action");
      Menu_AppendItem(defAction.DropDown, ModelAction.Type.Purge.ToString(), (s, e) => Menu_DefaultActionClicked(ModelAction.Type.Purge), actionParam, DefaultAction == ModelAction.Type.Purge);
      Menu_AppendItem(defAction.DropDown, ModelAction.Type.Pull.ToString(), (s, e) => Menu_DefaultActionClicked(ModelAction.Type.Pull), actionParam, DefaultAction == ModelAction.Type.Pull);
      Menu_AppendItem(defAction.DropDown, ModelAction.Type.Push.ToString(), (s, e) => Menu_DefaultActionClicked(ModelAction.Type.Push), actionParam, DefaultAction == ModelAction.Type.Push);
      Menu_AppendItem(defAction.DropDown, ModelAction.Type.Bake.ToString(), (s, e) => Menu_DefaultActionClicked(ModelAction.Type.Bake), actionParam, DefaultAction == ModelAction.Type.Bake);
    }

    /// <summary>
    /// Each toggle records an undo event and persists the new value under the key that
    /// ValuesChanged reads.
    /// </summary>
    private void Menu_UseTaskClicked(object sender, EventArgs e) {
      if (((IGH_TaskCapableComponent)this).UseTasks) {
        RecordUndoEvent("Disable Multithreading");
        ((IGH_TaskCapableComponent)this).UseTasks = false;
        SetValue(nameof(IGH_TaskCapableComponent.UseTasks), false);
      } else {
        RecordUndoEvent("Enable Multithreading");
        ((IGH_TaskCapableComponent)this).UseTasks = true;
        SetValue(nameof(IGH_TaskCapableComponent.UseTasks), true);
      }
      OnDisplayExpired(false);
    }

    /// <summary>
    /// The branch names setting changes what gets pushed, so data is cleared and the solution
    /// expires to push again.
    /// </summary>
    private void Menu_BranchNamesClicked(object sender, EventArgs e) {
      if (sender is ToolStripMenuItem) {
        RecordUndoEvent($"Set: Branch Names {!BranchNames}");
        BranchNames = !BranchNames;
        SetValue(nameof(BranchNames), BranchNames);
        ClearData();
        ExpireDownStreamObjects();
        ExpireSolution(true);
      }
    }

    /// <summary>
    /// Bake is offered only for an unlocked component whose names track something in the active
    /// document.
    /// </summary>
    public override bool IsBakeCapable => !Locked && CurrentContent(Instances.ActiveRhinoDoc).Any();

    public override void BakeGeometry(RhinoDoc doc, List<Guid> obj_ids) {
      // Passes null attributes, so BakeCache skips the confirmation dialog for this overload.
      BakeGeometry(doc, default, obj_ids);
    }

    public override void BakeGeometry(RhinoDoc doc, ObjectAttributes att, List<Guid> obj_ids) {
      BakeCache(doc, att, obj_ids);
    }

    /// <summary>
    /// Passes non-null attributes, so BakeCache asks for confirmation first.
    /// </summary>
    private void Menu_BakeClicked(object sender, EventArgs e) {
      if (sender is ToolStripMenuItem) {
        if (Instances.ActiveRhinoDoc is RhinoDoc doc)
          BakeCache(doc, new ObjectAttributes(), new List<Guid>());
      }
    }

    /// <summary>
    /// Detaches every item tracked under the current names so the cache no longer owns or purges
    /// it. Cache user strings are stripped from non-block objects and their ids are added to
    /// obj_ids. All changes go into one undo record. A toast reports the count, and Result is
    /// cleared.
    /// </summary>
    private void BakeCache(RhinoDoc activeDoc, ObjectAttributes att, List<Guid> obj_ids) {
      var toReplace = new List<RhinoObject>();

      int bakeCount = 0;
      uint record = 0;
      if (att is not null) {
        string text = "content";
        var names = CurrentNameSet();
        // A single explicit name is quoted in the message. The default authority name, or several
        // names, read as "content".
        if (names.Count == 1 && names.First() != _AuthorityId)
          text = $"'{names.First()}'";
        var dialog = new ThemedMessageBox {
          Image = Instances.BakeIcon24.ToEto(),
          Title = $"Bake {NickName}",
          TextAlignment = Eto.Forms.TextAlignment.Left,
          Text = $"Cache {text} will be baked on the model and flushed." + Environment.NewLine + Environment.NewLine +
            $"This component will no longer drive current cache content," + Environment.NewLine +
            $"next time it runs will create a new set of content on the model." + Environment.NewLine,
        };
        dialog.AddButton("Cancel", 2, false, true);
        // Only the Continue button returns 11. Cancel or closing the dialog leaves the cache
        // untouched.
        dialog.AddButton("Continue", 11, true, false);
        dialog.LoadComplete += (s, e) => {
          var p = Mouse.Position;
          var b = Eto.Drawing.Rectangle.Round(Eto.Forms.Screen.FromPoint(p).WorkingArea);
          const float dw = 220;
          const float dh = 100;
          // The mouse point is clamped to at least 220 by 100 units inside the working area and
          // then offset by that amount. For example, a mouse at X 100 on a screen starting at 0
          // gives X 220, so the dialog's left edge is 0.
          float x = Math.Max(Math.Min(p.X, b.Right - dw), b.Left + dw);
          float y = Math.Max(Math.Min(p.Y, b.Bottom - dh), b.Top + dh);
          dialog.Location = Eto.Drawing.Point.Round(new Eto.Drawing.PointF(x - dw, y - dh));
        };
        dialog.ShowModal(Instances.EtoDocumentEditor);
        if ((dialog.Result as int?) != 11)
          return;
      }
      try {
        record = activeDoc.BeginUndoRecord($"Bake {NickName}");
        foreach (var value in CurrentContent(activeDoc)) {
          if (value is RhinoObject target){
            target.Attributes = target.Attributes;
            if (!target.IsInstanceDefinitionGeometry) {
              var attributes = target.Attributes;
              foreach (var key in attributes.GetUserStrings().Keys) {
                // Removes user strings whose key matches the "Cache(*)" wildcard pattern.
                if (GH_PatternMatching.MatchWildcards(key, $"{nameof(Cache)}(*)", false, CultureInfo.InvariantCulture))
                  attributes.DeleteUserString(key);
              }
              obj_ids.Add(target.Id);
            }
            // Tracking is removed from block geometry too, although its user strings and ids are
            // left as they are.
            ModelContentTracking.RemoveTracking(target);
            toReplace.Add(target);
            target.CommitChanges();
            ++bakeCount;
          } else if (value is not null) {
            ModelContentTracking.RemoveTracking(value);
            ++bakeCount;
          }
        }
      } finally {
        activeDoc.EndUndoRecord(record);
      }

      // Counts of 0 and 1 use the singular wording.
      switch (bakeCount) {
        default:
          activeDoc.Views.ActiveView.ShowToast($"{bakeCount} items are no longer in the cache", 24);
          break;
        case 0:
        case 1:
          activeDoc.Views.ActiveView.ShowToast($"{bakeCount} item is no longer in the cache", 24);
          break;
      }

      // Result is cleared without recomputing, and the preview boxes are reset so stale cache
      // geometry disappears.
      int ouputIndex = Params.IndexOfOutputParam(_Result_);
      if (ouputIndex >= 0) {
        var result = Params.Output[ouputIndex];
        result.ClearData();
        result.ExpireSolution(recompute: false);
        result.OnDisplayExpired(false);
        _ClipBox = default;
        _CacheBox = default;
      }
    }

    /// <summary>
    /// Selects each tracked Rhino object with redraw suspended, then restores the previous redraw
    /// state. The toast shows "n/m" when some objects could not be selected.
    /// </summary>
    private void Menu_SelectClicked(object sender, EventArgs e) {
      if (sender is ToolStripMenuItem) {
        if (Instances.ActiveRhinoDoc is RhinoDoc doc) {
          int selCount = 0;
          int allCount = 0;
          var redraw = doc.Views.RedrawEnabled;
          try {
            doc.Views.RedrawEnabled = false;
            foreach (var value in CurrentContent(doc)) {
              if (value is RhinoObject target) {
                ++allCount;
                if (target.Select(true, true, true, true, true, true) != 0)
                  ++selCount;
              }
            }
          } finally {
            doc.Views.RedrawEnabled = redraw;
          }
          switch (selCount) {
            default:
              doc.Views.ActiveView.ShowToast(
                selCount == allCount ?
                $"{selCount} objects added to selection" :
                $"{selCount}/{allCount} objects added to selection", 24);
              break;
            case 0:
            case 1:
              doc.Views.ActiveView.ShowToast(
                selCount == allCount ?
                $"{selCount} object added to selection" :
                $"{selCount}/{allCount} object added to selection", 24);
              break;
          }
          // Focus moves to the Rhino window only when something was selected.
          if (selCount > 0)
            RhinoApp.SetFocusToMainWindow();
        }
      }
    }


    /// <summary>
    /// Persists the new default action under the _Action_ key and solves again, because True values
    /// and button presses now resolve differently.
    /// </summary>
    private void Menu_DefaultActionClicked(ModelAction.Type action) {
      RecordUndoEvent($"Set: {nameof(Action)} {action}");
      DefaultAction = action;
      SetValue(_Action_, (int)DefaultAction);
      ClearData();
      ExpireDownStreamObjects();
      ExpireSolution(true);
    }
    #endregion
    #region Utility
    /// <summary>
    /// Ignores events from other documents. Cleanup runs before the recording ends, so the purge
    /// deletions belong to the same undo record. At the end the handler unsubscribes.
    /// </summary>
    void UndoRedoEvent(object sender, UndoRedoEventArgs e) {
      if (_DocumentSerial != e.DocumentSerialNumber)
        return;

      if (e.IsBeforeEndRecording)
        CleanupContent(OnPingDocument());
      if (e.IsEndRecording) {
        _DocumentSerial = default;
        Rhino.Commands.Command.UndoRedo -= UndoRedoEvent;
      }
    }

    /// <summary>
    /// Static handler, so one subscription serves the shared table. It purges, clears the reference
    /// table when the Rhino document is writable, and unsubscribes so the next solution's first
    /// CurrentContent call subscribes again.
    /// </summary>
    static void SolutionEnd(object sender, GH_SolutionEventArgs e) {
      if (sender is GH_Document solution) {
        CleanupContent(solution);
        if (CanWrite(solution, solution.RhinoDocument))
          solution.ClearReferenceTable();
        solution.SolutionEnd -= SolutionEnd;
      }
    }

    void Param_ActionChanged(IGH_DocumentObject sender, GH_ObjectChangedEventArgs e) {
      // Let the modified value be restored on undo|redo.
      if (e.Type == GH_ObjectEventType.Sources) {
        DestroyIconCache();
        if (OnPingDocument() is GH_Document doc) {
          // Undo and redo restore a value list's earlier state, so no edit is made then.
          if (doc.UndoServer?.IsUndoing == true ||
              doc.UndoServer?.IsRedoing == true)
            return;
          if (sender is Param_ModelAction action) {
            foreach (var source in action.Sources) {
              // Only a newly connected value list whose name differs from the Action input is
              // rewritten. Lists already converted keep the user's later edits.
              if (source is GH_ValueList valueList && valueList.Name != action.Name) {
                valueList.RecordUndoEvent("Edit Values");
                valueList.Name = action.Name;
                valueList.NickName = action.Name;
                valueList.Description = "Provides a list of action values to choose from.";
                valueList.ListMode = GH_ValueListMode.DropDown;
                valueList.ListItems.Clear();

                valueList.ListItems.Add(new GH_ValueListItem(ModelAction.Type.Purge.ToString(), $"\"{ModelAction.Type.Purge}\""));
                valueList.ListItems.Add(new GH_ValueListItem(ModelAction.Type.Pull.ToString(), $"\"{ModelAction.Type.Pull}\""));
                valueList.ListItems.Add(new GH_ValueListItem(ModelAction.Type.Push.ToString(), $"\"{ModelAction.Type.Push}\""));
                valueList.ListItems.Add(new GH_ValueListItem(ModelAction.Type.Bake.ToString(), $"\"{ModelAction.Type.Bake}\""));

                // Preselect pull since the default can be changed by user anyway
                valueList.ListItems[1].Selected = true;
                // The value list edit is merged with the preceding undo record, so one undo
                // reverts both.
                doc.UndoServer.MergeRecords(2);
                valueList.ClearData();
                valueList.OnDisplayExpired(true);
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// The shared table is taken and reset before any work, so a second call, for example from both
    /// SolutionEnd and UndoRedoEvent, finds null and does nothing.
    /// </summary>
    static void CleanupContent(GH_Document solution) {
      var content = _Content; _Content = default;
      if (content is not null) {
        foreach (var item in content) {
          var doc = item.Key;
          if (CanWrite(solution, doc)) {
            var parameter = item.Value;
            // Only caches activated by a Push, Purge or other requested action are purged. A cache
            // that was only queried is left intact.
            var trackedParameters = parameter.Caches.Values.Where(x => x.Activated).Select(x => x.Table);
            if (trackedParameters.Any()) {
              // An undo record is opened only when solution undo records are enabled in the
              // settings. Otherwise record is 0.
              uint record = Grasshopper.CentralSettings.CreateSolutionUndoRecord ?
                doc.BeginUndoRecord("Cache Cleanup") : default;
              try {
                PurgeContent(doc, trackedParameters, parameter.Active);
              } finally {
                doc.EndUndoRecord(record);
              }
            }
          }
        }
      }
    }

    bool IsWriting {
      get {
        int index = Params.IndexOfInputParam(_Content_);
        // True when the Content input exists and holds data. The tooltip uses it to choose between
        // input and cache wording.
        return index >= 0 && !Params.Input[index].VolatileData.IsEmpty;
      }
    }

    bool IsReading {
      get {
        int index = Params.IndexOfOutputParam(_Result_);
        return index >= 0;
      }
    }

    /// <summary>
    /// Precondition: CurrentContent must already have created the entry for this document in the
    /// current solution. The item is added under a separate "{Purge}" key with branch -1 in that
    /// document's cache table.
    /// </summary>
    static void DiscardContent(RhinoDoc document, Guid contentId) {
      if (ModelContentTracking.FromId(document, contentId) is object component) {
        var enabler = ModelContentEnabler.Of(component);
        ModelContentTracking.AddContent(_Content[document].Caches, "{Purge}",
          enabler.ContentType, -1, component, 0);
      }
    }

    /// <summary>
    /// Active ids survive cleanup even if their cache is activated.
    /// </summary>
    static void KeepContent(RhinoDoc document, Guid contentId) =>
      _Content[document].Active.Add(contentId);

    /// <summary>
    /// The item is kept so cleanup leaves it, and its tracking info is reset to the default so the
    /// cache stops claiming it.
    /// </summary>
    static void BakeContent(RhinoDoc document, Guid contentId) {
      KeepContent(document, contentId);
      if (ModelContentTracking.FromId(document, contentId) is object component)
        ModelContentEnabler.Of(component).TrackContent(component, default);
    }

    /// <summary>
    /// Finds the slot for T through ToContentType, then flattens every branch of that slot and
    /// keeps only items of type T.
    /// </summary>
    static IEnumerable<T> SelectMany<T>(SortedList<int, IList<(object Content, int branch)>>[] list) {
      var contentType = ModelContentTracking.ToContentType(typeof(T));
      return list[(int)contentType].Values.SelectMany(v => v.Select(x => x.Content)).OfType<T>();
    }

    /// <summary>
    /// Deletes inactive tracked content in dependency order: objects and lights first, then block
    /// definitions, styles, layers, linetypes and hatch patterns, then materials, render content
    /// and views. Earlier deletions lower the use counts checked later. Materials freed by deleted
    /// objects, blocks and layers are gathered along the way.
    /// </summary>
    static void PurgeContent(RhinoDoc document, IEnumerable<SortedList<int, IList<(object Content, int branch)>>[]> data, HashSet<Guid> active) {
      var renderCountentReferences = new Dictionary<Guid, int>();
      // Deleted, reference and active items are never purged.
      bool IsTrackable(ModelComponent value) => !value.IsDeleted && !value.IsReference && !active.Contains(value.Id);
      // Content without a document owner returns int.MaxValue and child content returns 1, so
      // neither is ever deletable here. Top-level content returns its use count minus the
      // materials deleted in this purge that referenced it. For example, a use count of 2 with 2
      // deleted referencing materials gives 0, which is deletable.
      int TrackedObjectCount(RenderContent renderContent) {
        if (renderContent.DocumentOwner is null)
          return int.MaxValue;
        if (renderContent.Parent is not null)
          return 1;
        if (!renderCountentReferences.TryGetValue(renderContent.Id, out int embedReferences))
          embedReferences = 0;
        return renderContent.UseCount() - embedReferences;
      }
      bool IsDeletable(RenderContent value) => TrackedObjectCount(value) <= 0 && !value.IsReference() && !active.Contains(value.Id);

      var materials = new List<Material>();

      foreach (var item in data) {
        foreach (var target in SelectMany<RhinoObject>(item).Where(
          value => RhinoObject.FromRuntimeSerialNumber(value.RuntimeSerialNumber) is not null && value.IsDeletable && !value.IsInstanceDefinitionGeometry && IsTrackable(value))) {
          int index = target.Attributes.MaterialIndex;
          // The material index is collected only when the delete succeeds, so the material pass
          // below can test it.
          if (document.Objects.Delete(target, quiet: true, ignoreModes: true) && index >= 0)
            materials.Add(document.Materials[index]);
        }
      }
      foreach (var item in data) {
        foreach (var target in SelectMany<LightObject>(item).Where(
          value => RhinoObject.FromRuntimeSerialNumber(value.RuntimeSerialNumber) is not null && value.IsDeletable && !value.IsInstanceDefinitionGeometry && IsTrackable(value))) {
          int index = target.Attributes.MaterialIndex;
          if (document.Objects.Delete(target, quiet: true, ignoreModes: true) && index >= 0)
            materials.Add(document.Materials[index]);
        }
      }
      foreach (var item in data) {
        // Definitions are ordered by use count. Only those with no remaining uses are deleted,
        // after the object pass has removed their tracked instances.
        var instanceDefinition = SelectMany<InstanceDefinition>(item).Where(
          value => IsTrackable(value)).OrderBy(x => x.UseCount());

        // Materials of every definition's objects are gathered before deletion, since the objects
        // cannot be read afterwards.
        materials.AddRange(instanceDefinition
          .SelectMany(x => x.GetObjects())
          .Select(x => document.Materials[x.Attributes.MaterialIndex])
          .Where(x => x is not null && x.Index >= 0));

        foreach (var value in instanceDefinition) {
          if (value.UseCount() <= 0)
            _ = document.InstanceDefinitions.Delete(value.Index, false, true);
        }
      }
      foreach (var item in data) {
        foreach (var target in SelectMany<DimensionStyle>(item).Where(
          value => IsTrackable(value))) {
          document.DimStyles.Delete(target.Index, quiet: true);
        }
      }
      foreach (var item in data) {
        var layers = SelectMany<Layer>(item).Where(value => IsTrackable(value)).ToArray();
        // Repeat deleting while deletes are possible
        while (document.Layers.Delete(layers.Where(x => !x.IsDeleted && x.GetChildren() is null)
          .Select(x => x.Index), quiet: true) > 0) ;
        materials.AddRange(layers.Where(x => x.IsDeleted)
          .Select(x => document.Materials[x.RenderMaterialIndex])
          .Where(x => x is not null && x.Index >= 0));
      }
      foreach (var item in data) {
        foreach (var target in SelectMany<SectionStyle>(item).Where(value => IsTrackable(value))) {
          document.SectionStyles.Delete(target.Index, quiet: true);
        }
      }
      foreach (var item in data) {
        var linetypes = SelectMany<Linetype>(item).Where(
          value => IsTrackable(value));
        document.Linetypes.Delete(linetypes.Select(x => x.Index), quiet: true);
      }
      foreach (var item in data) {
        foreach (var target in SelectMany<HatchPattern>(item).OfType<HatchPattern>().Where(
          value => IsTrackable(value))) {
          document.HatchPatterns.Delete(target.Index, quiet: true);
        }
      }
      // Tracked and gathered materials are deleted once each, and only while unused. Each deleted
      // material that refers to a render material adds one to that render material's
      // freed-reference count.
      foreach (var item in data) {
        using var r1 = SelectMany<Material>(item)
          .Concat(materials)
          .Where(x => IsTrackable(x) && x.UseCount <= 0)
          .Select(x => x.Index)
          .Distinct().GetEnumerator();
        while (r1.MoveNext()) {
          var index = r1.Current;
          var id = document.Materials[index].RenderMaterialInstanceId;
          if (document.Materials.DeleteAt(index) && id != Guid.Empty) {
            if (!renderCountentReferences.TryGetValue(id, out int references))
              references = 0;
            renderCountentReferences[id] = references + 1;
          }
        }
      }
      // Runs after materials are deleted, so TrackedObjectCount sees the freed references.
      foreach (var item in data) {
        foreach (var target in SelectMany<RenderMaterial>(item).Where(
          value => IsDeletable(value)))
          document.RenderMaterials.Remove(target);
      }
      foreach (var item in data) {
        foreach (var target in SelectMany<RenderEnvironment>(item).Where(
          value => IsDeletable(value)))
          document.RenderEnvironments.Remove(target);
      }
      foreach (var item in data) {
        foreach (var target in SelectMany<RenderTexture>(item).Where(
          value => IsDeletable(value)))
          document.RenderTextures.Remove(target);
      }
      foreach (var item in data) {
        foreach (var target in SelectMany<RhinoView>(item)) {
          // A view stays open when its main viewport id is active.
          if (!active.Contains(target.MainViewport.Id))
            target.Close();
        }
      }
      foreach (var item in data) {
        foreach (var target in SelectMany<RhinoPageView>(item)) {
          // Page views use the same rule: they stay open only when their main viewport id is
          // active.
          if (!active.Contains(target.MainViewport.Id))
            target.Close();
        }
      }
    }
    #endregion
  }
}
