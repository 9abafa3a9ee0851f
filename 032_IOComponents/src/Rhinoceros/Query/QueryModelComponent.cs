/*
 * Base class for Grasshopper components that read a Rhino document and solve again when that
 * document changes. While the component sits in an unlocked document and AutoUpdate is on, it
 * subscribes to Rhino events. Subclasses add their own table events in AddModelHandlers and report
 * relevant changes through DocumentModified. DocumentModified either schedules a delayed expiry
 * through ExpireNextSolution or, while an undo record is open, defers it to UndoRedoEvent, which
 * may disable the canvas until the editor window is activated again. Components that bake during a
 * solution and expire this one are kept in LoopSources and drawn as warning wires by
 * QueryAttributes.
 */
namespace IOComponents.Rhinoceros.Query
{
  using Grasshopper;
  using Grasshopper.GUI.Canvas;
  using Grasshopper.Kernel;
  using Grasshopper.Rhinoceros;
  using Grasshopper.Rhinoceros.Model;
  using Grasshopper.Rhinoceros.Model.Params;
  using Grasshopper.Rhinoceros.Params;
  using GH_IO.Serialization;
  using Rhino;
  using Rhino.DocObjects;
  using Rhino.DocObjects.Tables;
  using Rhino.Render;
  using System;
  using System.Collections.Generic;
  using System.Drawing;
  using System.Globalization;
  using System.Linq;
  using System.Windows.Forms;

  public abstract class QueryModelComponent : ZuiComponent
  {
    /// <summary>
    /// Static, so every query component shares one pending flag. DocumentModified sets it for undo
    /// or redo changes, and it is cleared when the document editor is activated.
    /// </summary>
    private static bool SolutionPending = false;
    /// <summary>
    /// Guards ExpireNextSolution, so several document events arriving before the scheduled callback
    /// produce a single expiry.
    /// </summary>
    private bool _ExpireScheduled = false;
    private bool _AutoUpdate = true;
    /// <summary>
    /// Null means no change is waiting for the end of an undo record. Any value, even false, makes
    /// UndoRedoEvent schedule an expiry.
    /// </summary>
    private bool? _DocumentModified = default(bool?);
    /// <inheritdoc/>
    protected QueryModelComponent(string name, string nickname, string description, string category, string subCategory) : base(name, nickname, description, category, subCategory)
    {
    }

    /// <summary>
    /// Runs once for the type. The editor's Activated handler can only be attached once a canvas
    /// exists, so it is hooked on the first canvas creation, and each local function unsubscribes
    /// itself after it fires.
    /// </summary>
    static QueryModelComponent()
    {
      Instances.CanvasCreated += Canvas_Created;
      Instances.CanvasDestroyed += Canvas_Destroyed;

      void Canvas_Created(GH_Canvas canvas)
      {
        Instances.CanvasCreated -= Canvas_Created;
        Instances.DocumentEditor.Activated += DocumentEditor_Activated;
      };

      void Canvas_Destroyed(GH_Canvas canvas)
      {
        Instances.DocumentEditor.Activated -= DocumentEditor_Activated;
        Instances.CanvasDestroyed -= Canvas_Destroyed;
      };
    }

    /// <summary>
    /// Resumes work deferred by an undo or redo. It re-enables the active canvas and its document
    /// and starts a new solution, but only when a change is pending and the sender is the document
    /// editor.
    /// </summary>
    private static void DocumentEditor_Activated(object sender, EventArgs e)
    {
      if (SolutionPending && sender is Grasshopper.GUI.GH_DocumentEditor)
      {
        if (Instances.ActiveCanvas is GH_Canvas canvas)
        {
          // Cleared first, so later activations do nothing until another undo or redo sets it
          // again.
          SolutionPending = false;
          canvas.Enabled = true;
          if (canvas.Document is GH_Document document)
          {
            document.Enabled = true;
            document.NewSolution(false);
          }
        }
      }
    }

    /// <summary>Gets or sets if this component updates automatically.</summary>
    public bool AutoUpdate
    {
      get => _AutoUpdate;
      set
      {
        // Setting the same value is ignored, so handlers are not removed and re-added for nothing.
        if (_AutoUpdate == value) return;
        _AutoUpdate = value;
        if (value) EnableModelHandlers();
        else DisableModelHandlers();
      }
    }
    /// <summary>
    /// Locking detaches the Rhino event handlers. Unlocking re-attaches them, still subject to the
    /// AutoUpdate check in EnableModelHandlers.
    /// </summary>
    public override bool Locked
    {
      get => base.Locked;
      set
      {
        if (base.Locked == value) return;
        base.Locked = value;
        if (value) DisableModelHandlers();
        else EnableModelHandlers();
      }
    }

    public override void AddedToDocument(GH_Document document)
    {
      base.AddedToDocument(document);
      EnableModelHandlers();
    }
    public override void RemovedFromDocument(GH_Document document)
    {
      DisableModelHandlers();
      base.RemovedFromDocument(document);
    }
    /// <summary>
    /// Unload, close and lock detach the handlers; load, open and unlock attach them; any other
    /// context changes nothing.
    /// </summary>
    public override void DocumentContextChanged(GH_Document document, GH_DocumentContext context)
    {
      switch (context)
      {
        case GH_DocumentContext.Unloaded:
        case GH_DocumentContext.Close:
        case GH_DocumentContext.Lock:
          DisableModelHandlers();
          break;
        case GH_DocumentContext.Loaded:
        case GH_DocumentContext.Open:
        case GH_DocumentContext.Unlock:
          EnableModelHandlers();
          break;
      }
    }

    protected void EnableModelHandlers()
    {
      // The component must be unlocked and have AutoUpdate on; otherwise the handlers stay
      // detached.
      if (Locked || !AutoUpdate) return;
      AddModelHandlers();
    }
    protected void DisableModelHandlers()
    {
      RemoveModelHandlers();
    }

    protected virtual void AddModelHandlers()
    {
      // Removing first keeps a second call from subscribing the same handlers twice.
      RemoveModelHandlers();
      RhinoDoc.CloseDocument += OnCloseDocument;
      Rhino.Commands.Command.UndoRedo += UndoRedoEvent;
    }
    /// <summary>
    /// Overrides remove their own handlers and then call this base method.
    /// </summary>
    protected virtual void RemoveModelHandlers()
    {
      Rhino.Commands.Command.UndoRedo -= UndoRedoEvent;
      RhinoDoc.CloseDocument -= OnCloseDocument;
    }

    /// <summary>
    /// Helper method to determine if a rhino event happened for the document this component is associated with.
    /// </summary>
    protected bool IsRelevantDocument(RhinoDoc document)
    {
      // A component outside a Grasshopper document, or in one without a Rhino document, treats
      // every event as unrelated.
      if (OnPingDocument()?.RhinoDocument is not RhinoDoc owner) return false;
      return owner.Equals(document);
    }

    private void OnCloseDocument(object sender, DocumentEventArgs e)
    {
      if (!IsRelevantDocument(e.Document)) return;
      // Closing the owning Rhino document expires the component without recomputing dependents,
      // then redraws it.
      ExpireSolution(false);
      OnDisplayExpired(false);
    }
    private void UndoRedoEvent(object sender, Rhino.Commands.UndoRedoEventArgs e)
    {
      // Acts only at the end of an undo record, after DocumentModified has stored a deferred
      // change.
      if (!e.IsBeforeEndRecording) return;
      if (_DocumentModified.HasValue)
      {
        if (Instances.ActiveCanvas is GH_Canvas canvas)
        {
          // While SolutionPending is set, the canvas and its document stay disabled until
          // DocumentEditor_Activated re-enables them. Otherwise they are re-enabled here.
          canvas.Enabled = !SolutionPending;
          canvas.Document.Enabled = canvas.Enabled;
        }
        _DocumentModified = default;
        ExpireNextSolution();
      }
    }

    public void ExpireNextSolution()
    {
      if (_ExpireScheduled) return;
      // Outside a document there is nothing to schedule on, so the component expires at once.
      if (OnPingDocument() is not GH_Document document)
      {
        ExpireSolution(false);
        return;
      }
      _ExpireScheduled = true;
      // Waits 100 ms when no solution is running and 1000 ms when one is (SolutionDepth is
      // nonzero).
      document.ScheduleSolution(document.SolutionDepth == 0 ? 100 : 1000, (d) =>
      {
        _ExpireScheduled = false;
        // Loop sources belong to the solution being replaced, so they are dropped before expiring.
        LoopSources.Clear();
        ExpireSolution(false);
      });
    }
    /// <summary>
    /// Subclasses call this when they see a relevant Rhino change. It is ignored while the
    /// component is blank or collecting data.
    /// </summary>
    protected void DocumentModified(RhinoDoc document)
    {
      if (Phase == GH_SolutionPhase.Blank) return;
      else if (Phase == GH_SolutionPhase.Collecting) return;

      // A change made outside undo or redo while Grasshopper is processing came from a component
      // in this document. The active baker, if any, is named in a remark and added to LoopSources,
      // and the display is redrawn only the first time it is added.
      if (!document.UndoActive && !document.RedoActive)
        if (OnPingDocument() is GH_Document grasshopper && grasshopper.SolutionState == GH_ProcessStep.Process)
          if (Rhinoceros.Baker.Component_Bake.ActiveBacker is IGH_ActiveObject backer)
          {
            var message = $"'{backer.Name}' expired '{Name}'.";
            AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, message);
            if (LoopSources.Add(backer))
              OnDisplayExpired(false);
          }
          else AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, $"Some other component expired '{Name}'.");

      // Without an open undo record, the expiry is scheduled now. Inside one, an undo or redo sets
      // the shared SolutionPending, and any other change records true. For example, during an undo
      // userInitiated is true, so SolutionPending becomes true and _DocumentModified becomes false
      // but non-null; UndoRedoEvent then disables the canvas and schedules the expiry.
      if (!document.UndoRecordingIsActive)
        ExpireNextSolution();
      else
      {
        var userInitiated = document.UndoActive || document.RedoActive;
        SolutionPending |= userInitiated;
        _DocumentModified = _DocumentModified.GetValueOrDefault() || !userInitiated;
      } 
    }

    /// <summary>
    /// Returns the name used for filtering. Live layers give their full path, and deleted layers
    /// give their deleted name, prefixed with the parent path and "::" when they have a parent.
    /// Other model components give Name or DeletedName, render content gives Name, and anything
    /// else, including null, gives an empty string.
    /// </summary>
    public static string? ContentPath(object? content)
    {
      switch (content)
      {
        case Layer layer when !layer.IsDeleted: return layer.FullPath;
        case Layer layer: return (layer.ParentLayerId == Guid.Empty) ? $"{layer.DeletedName}" : $"{layer.Document().Layers.FindId(layer.ParentLayerId).FullPath}::{layer.DeletedName}";
        case ModelComponent component when !component.IsDeleted: return component.Name;
        case ModelComponent component: return component.DeletedName;
        case RenderContent render: return render.Name;
        default: return string.Empty;
      }
    }
    /// <summary>
    /// Null and reference components never pass; any other component is matched by its ContentPath
    /// against the pattern using the invariant culture.
    /// </summary>
    protected bool PassFilter(ModelComponent? content, string pattern, Param_MatchText param)
    {
      if (content == null) return false;
      if (content.IsReference) return false;
      return param.MatchText(ContentPath(content), pattern, true, CultureInfo.InvariantCulture);
    }
    protected static bool PassFilter(ObjectAttributes? content, string pattern, Param_MatchText param)
    {
      if (content == null) return false;
      return param.MatchText(content.Name, pattern, true, CultureInfo.InvariantCulture);
    }
    /// <summary>
    /// Same rule for render content: null or reference content fails, otherwise its name is
    /// matched.
    /// </summary>
    protected static bool PassFilter(RenderContent? content, string pattern, Param_MatchText param)
    {
      if (content == null) return false;
      if (content.IsReference()) return false;
      return param.MatchText(content.Name, pattern, true, CultureInfo.InvariantCulture);
    }
    protected static bool PassFilter(Rhino.Display.RhinoViewport? content, string pattern, Param_MatchText param)
    {
      if (content == null) return false;
      return param.MatchText(content.Name, pattern, true, CultureInfo.InvariantCulture);
    }
    protected static bool PassFilter(Rhino.Display.RhinoView? content, string pattern, Param_MatchText param)
    {
      // Views are matched by the name of their main viewport.
      if (content == null) return false;
      return param.MatchText(content.MainViewport.Name, pattern, true, CultureInfo.InvariantCulture);
    }

    public override void CreateAttributes()
    {
      // Uses QueryAttributes so the Update button and the loop-source wires are drawn.
      base.Attributes = new QueryAttributes(this);
    }

    /// <inheritdoc/>
    public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
    {
      base.AppendAdditionalMenuItems(menu);
      Menu_AppendSeparator(menu);
      Menu_AppendItem(menu, "Update Automatically", Menu_UpdateAutomatically, true, AutoUpdate);
    }
    /// <summary>
    /// Records the undo event before flipping AutoUpdate, so undo restores the previous state. Does
    /// nothing when the component is not in a document.
    /// </summary>
    private void Menu_UpdateAutomatically(object sender, EventArgs e)
    {
      if (OnPingDocument() != null)
      {
        RecordUndoEvent($"{Name} : Auto Update {(AutoUpdate ? "Disabled" : "Enabled")}");
        AutoUpdate = !AutoUpdate;
        Attributes.ExpireLayout();
        OnDisplayExpired(true);
      }
    }

    /// <inheritdoc/>
    public override bool Write(GH_IO.Serialization.GH_IWriter writer)
    {
      if (!base.Write(writer)) return false;
      writer.SetBoolean("AutoUpdateState", _AutoUpdate);
      return true;
    }
    /// <inheritdoc/>
    public override bool Read(GH_IO.Serialization.GH_IReader reader)
    {
      if (!base.Read(reader)) return false;
      // If the key is missing or cannot be read, the component falls back to updating
      // automatically.
      if (!reader.TryGetBoolean("AutoUpdateState", ref _AutoUpdate))
        _AutoUpdate = true;
      return true;
    }

    protected class QueryAttributes : ExpireButtonAttributes
    {
      public QueryAttributes(QueryModelComponent owner) : base(owner)
      {
      }
      protected override string DisplayText => "Update";
      /// <summary>
      /// The manual Update button is shown only when automatic updating is off.
      /// </summary>
      protected override bool Visible => !(Owner as QueryModelComponent).AutoUpdate;
      protected override void Render(GH_Canvas canvas, Graphics graphics, GH_CanvasChannel channel)
      {
        base.Render(canvas, graphics, channel);
        // On the groups channel, draws a wire in warning colours from each loop-source component's
        // first output grip to this component's bounds.
        if (channel == GH_CanvasChannel.Groups)
        {
          if (Owner is QueryModelComponent component)
          {
            foreach (var other in component.LoopSources.OfType<IGH_Component>())
            {
              var color = Selected ? Grasshopper.GUI.Canvas.GH_Skin.palette_warning_selected.Fill : Grasshopper.GUI.Canvas.GH_Skin.palette_warning_standard.Fill;
              var p = other.Params.Output[0].Attributes.OutputGrip;
              var r = GH_Convert.ToRectangle(Bounds);
              Grasshopper.Kernel.Special.GH_TimerAttributes.RenderTimerConnection(graphics,p,r,color,false);
            }
          }
        }
      }
    }

    /// <summary>
    /// Objects that expired this component during the current solution. DocumentModified fills it
    /// and the scheduled expiry in ExpireNextSolution clears it.
    /// </summary>
    private readonly HashSet<IGH_ActiveObject> LoopSources = new HashSet<IGH_ActiveObject>();
  }
}
