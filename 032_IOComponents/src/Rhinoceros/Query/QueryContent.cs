/*
 * Base for query components that re-solve when their linked Rhino document changes. The
 * synchronise flag and Locked decide whether model event handlers are attached. Document
 * add/remove and context changes attach or detach them. Only the close-document handler is
 * subscribed here; subclasses add more through AddModelHandlers/RemoveModelHandlers and can call
 * DocumentModified to schedule a debounced expiry. It also provides name/path filtering helpers, a
 * Query button shown when not synchronising, a Synchronise menu toggle and persistence of that
 * flag.
 */
using System;
using System.Globalization;
using System.Windows.Forms;
using GH_IO.Serialization;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Attributes;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Display;

using My;
using Rhino.Render;

namespace IOComponents.Rhinoceros.Query
{
  public abstract class QueryContent : ZuiComponent
  {
    #region Fields

    /// <summary>
    /// Set while a scheduled expiry is pending, so repeated model events queue only one.
    /// </summary>
    private bool _ExpireScheduled;
    /// <summary>
    /// Stored preference; the public property also requires IsSyncroniseCapable.
    /// </summary>
    private bool _ExpireOnModelEvent = true;

    #endregion

    #region Constructors

    protected internal QueryContent(string name, string nickname, string description, string category,
      string subCategory)
      : base(name, nickname, description, category, subCategory)
    {
    }

    #endregion

    #region Public properties

    /// <summary>
    /// Manual querying is offered only when automatic synchronisation is off.
    /// </summary>
    internal virtual bool IsQueryCapable => !ExpireOnModelEvent;

    internal virtual bool IsSyncroniseCapable => true;

    /// <summary>
    /// Determines whether this component should expire after every model document event.
    /// </summary>
    public bool ExpireOnModelEvent
    {
      // A subclass that cannot synchronise always reports false, while the stored value is kept
      // for serialisation.
      get => _ExpireOnModelEvent && IsSyncroniseCapable;
      set
      {
        if (!IsSyncroniseCapable)
          return;

        // Skipping unchanged values avoids toggling handlers needlessly.
        if (_ExpireOnModelEvent == value)
          return;
        _ExpireOnModelEvent = value;
        // EnableModelHandlers also checks Locked, so enabling synchronisation on a locked
        // component attaches nothing.
        if (value)
          EnableModelHandlers();
        else
          DisableModelHandlers();
      }
    }

    public override bool Locked
    {
      get => base.Locked;
      set
      {
        // Locking detaches handlers; unlocking reattaches them only if synchronisation is on.
        if (base.Locked == value)
          return;

        base.Locked = value;
        if (value)
          DisableModelHandlers();
        else
          EnableModelHandlers();
      }
    }

    #endregion

    #region Grasshopper life cycle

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
    /// Other contexts leave the handler state as it is.
    /// </summary>
    public override void DocumentContextChanged(GH_Document document, GH_DocumentContext context)
    {
      switch (context)
      {
        case GH_DocumentContext.Close:
        case GH_DocumentContext.Unloaded:
        case GH_DocumentContext.Lock:
          DisableModelHandlers();
          break;

        case GH_DocumentContext.Open:
        case GH_DocumentContext.Loaded:
        case GH_DocumentContext.Unlock:
          EnableModelHandlers();
          break;
      }
    }

    #endregion

    #region Model event handling

    protected void EnableModelHandlers()
    {
      // Handlers are attached only when unlocked and synchronising.
      if (Locked || !ExpireOnModelEvent)
        return;

      AddModelHandlers();
    }

    protected void DisableModelHandlers()
    {
      RemoveModelHandlers();
    }

    protected virtual void AddModelHandlers()
    {
      // Removing first keeps repeated enables from subscribing twice; overrides should call this
      // base to keep that behaviour.
      RemoveModelHandlers();
      RhinoDoc.CloseDocument += OnDocumentClosed;
    }

    protected virtual void RemoveModelHandlers()
    {
      RhinoDoc.CloseDocument -= OnDocumentClosed;
    }

    private void OnDocumentClosed(object sender, DocumentEventArgs e)
    {
      // Passing closing=true skips the availability check, which a document being closed may fail.
      if (!IsRelevantDocument(e.Document, true))
        return;

      ExpireSolution(false);
      OnDisplayExpired(false);
    }

    #endregion

    #region Rhino document handling


    /// <summary>
    /// Null when the component is not in a Grasshopper document or that document has no linked
    /// Rhino document.
    /// </summary>
    protected RhinoDoc CurrentDocument => OnPingDocument()?.RhinoDocument;

    protected RhinoDoc ActiveDocument => Instances.ActiveRhinoDoc;

    private bool IsCurrentDocumentAvailable(RhinoDoc document, bool closing)
    {
      // True only for the linked document, and, unless closing, only while it is available.
      return Equals(document, CurrentDocument) && (closing || document.IsAvailable);
    }

    protected virtual bool IsRelevantDocument(RhinoDoc document, bool closing = false)
    {
      return IsCurrentDocumentAvailable(document, closing);
    }

    #endregion

    #region Expiry

    /// <summary>
    /// Debounces expiry of the top-level object. Delays are 1000 ms when a solution is running
    /// (SolutionDepth non-zero), 0 ms when idle with undo recording, and otherwise 100 ms. Without
    /// an enabled document, it expires at once.
    /// </summary>
    public void ExpireNextSolution(bool undoRecoding)
    {
      if (_ExpireScheduled)
        return;

      GH_Document document = TopLevelObject.OnPingDocument();
      if (document != null && document.Enabled)
      {
        _ExpireScheduled = true;
        document.ScheduleSolution(document.SolutionDepth == 0 ? undoRecoding ? 0 : 100 : 1000, d =>
        {
          // The flag is cleared before expiring, so events raised during the expiry can schedule
          // again.
          _ExpireScheduled = false;
          ExpireTopSolution(false);
        });
        return;
      }

      ExpireTopSolution(false);
    }

    /// <summary>
    /// Called when the Rhino document changes. Off the main thread it just schedules an expiry
    /// without undo timing.
    /// </summary>
    protected void DocumentModified(RhinoDoc document)
    {
      if (RhinoApp.IsOnMainThread)
      {
        // Changes during this component's own collecting or computing are ignored.
        if (Phase == GH_SolutionPhase.Computing)
          return;
        if (Phase == GH_SolutionPhase.Collecting)
          return;

        #region Throw error if data is modified during a solution

        // Outside undo/redo, a change made while the Grasshopper document is processing is
        // reported as an error on the top-level object.
        if (!document.UndoActive && !document.RedoActive)
        {
          IGH_ActiveObject activeObject = TopLevelObject;
          GH_Document ghDoc = activeObject.OnPingDocument();
          if (ghDoc?.SolutionState == GH_ProcessStep.Process)
          {
            IGH_ActiveObject solvingObject = GH_Component.SolvingComponent.Current;
            if (solvingObject != null)
            {
              string message =
                string.Concat("'", activeObject.NickName, "' data was expired by '", solvingObject.NickName,
                  "' during the solution.");
              activeObject.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, message);

              // Registers the solving component as an expiration trigger; the display is refreshed
              // only when the trigger was added.
              bool? flag = (activeObject as GH_ActiveObject)?.AddRuntimeExpirationTrigger(solvingObject);
              if (flag.HasValue && flag.GetValueOrDefault())
              {
                activeObject.OnDisplayExpired(false);
              }
            }
            else
            {
              string message = string.Concat("'", activeObject.NickName, "' data was expired during the solution.");
              activeObject.AddRuntimeMessage(
                GH_RuntimeMessageLevel.Error,
                message);
            }
          }
        }

        #endregion

        // Undo recording in progress selects the zero-delay schedule.
        ExpireNextSolution(document.UndoRecordingIsActive);
        return;
      }

      ExpireNextSolution(false);
    }

    #endregion

    #region Solution

    protected override void AfterSolveInstance()
    {
      base.AfterSolveInstance();
      // When synchronising, the document's reference table is cleared after each solve.
      if (ExpireOnModelEvent)
        OnPingDocument()?.ClearReferenceTable();
    }

    #endregion

    #region Utility

    /// <summary>
    /// Builds a display path for model content; unknown types give an empty string. A deleted
    /// layer's path is rebuilt from its parents using deleted names, e.g. deleted "B" under live
    /// "A" gives "A" + Separator + "B". An unresolved parent contributes an empty prefix.
    /// </summary>
    public static string ContentPath(object content)
    {
      switch (content)
      {
        case Layer layer when layer.IsDeleted:
          var full = layer.ParentLayerId != Guid.Empty
            ? ContentPath(layer.Document().Layers.FindId(layer.ParentLayerId)) + ModelContentName.Separator
            : string.Empty;
          return full + layer.DeletedName;

        case Layer layer:
          return layer.FullPath;

        case ModelComponent component when component.IsDeleted:
          return component.DeletedName ?? string.Empty;

        case ModelComponent component:
          return component.Name ?? string.Empty;

        case RenderContent renderContent:
          return renderContent.Name ?? string.Empty;

        default:
          return string.Empty;
      }
    }

    /// <summary>
    /// Each overload rejects null content and matches one name: ModelContent by Path,
    /// ModelComponent by ContentPath, attributes and viewports by Name, views by their main
    /// viewport name.
    /// </summary>
    protected static bool PassFilter(ModelContent content, string pattern, Param_MatchText param)
    {
      if (content == null)
        return false;
      return param.MatchText(content.Path, pattern, true, CultureInfo.InvariantCulture);
    }

    protected bool PassFilter(ModelComponent content, string pattern, Param_MatchText param)
    {
      if (content == null)
        return false;
      // Components from reference files never match.
      if (content.IsReference)
        return false;
      return param.MatchText(ContentPath(content), pattern, true, CultureInfo.InvariantCulture);
    }

    protected static bool PassFilter(ObjectAttributes content, string pattern, Param_MatchText param)
    {
      if (content == null)
        return false;
      return param.MatchText(content.Name, pattern, true, CultureInfo.InvariantCulture);
    }

    protected static bool PassFilter(RhinoViewport content, string pattern, Param_MatchText param)
    {
      if (content == null)
        return false;
      return param.MatchText(content.Name, pattern, true, CultureInfo.InvariantCulture);
    }

    protected static bool PassFilter(RenderContent content, string pattern, Param_MatchText param)
    {
      if (content == null)
        return false;
      // Content from reference files never matches.
      if (content.IsReference())
        return false;
      return param.MatchText(content.Name, pattern, true, CultureInfo.InvariantCulture);
    }

    protected static bool PassFilter(RhinoView content, string pattern, Param_MatchText param)
    {
      if (content == null)
        return false;
      return param.MatchText(content.MainViewport.Name, pattern, true, CultureInfo.InvariantCulture);
    }

    #endregion

    #region Attributes

    public override void CreateAttributes()
    {
      Attributes = new QueryAttributes(this);
    }

    public override bool IsBakeCapable => false;

    /// <summary>
    /// Nested component attributes.
    /// </summary>
    protected class QueryAttributes : ExpireButtonAttributes
    {
      public QueryAttributes(QueryContent owner) : base(owner)
      {
      }

      private new QueryContent Owner => (QueryContent) base.Owner;

      protected override string DisplayText => "Query";

      /// <summary>
      /// Shows the Query button only when the component is query capable.
      /// </summary>
      protected override bool Visible => Owner.IsQueryCapable;
    }

    public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
    {
      Menu_AppendSeparator(menu);
      // Enabled only for capable components, and checked while synchronising.
      var toggle = Menu_AppendItem(menu, "Synchronise", Menu_Syncronise, IsSyncroniseCapable, ExpireOnModelEvent);
      toggle.Image = global::My.Resources.Res_ContextMenu.Modifier_Synchronize_16x16;
      toggle.ToolTipText = "When checked, this component triggers an update when relevant model content changes.";
      base.AppendAdditionalMenuItems(menu);
    }

    private void Menu_Syncronise(object sender, EventArgs e)
    {
      // Does nothing outside a document. Otherwise it records undo, flips the flag (which attaches
      // or detaches handlers) and re-solves.
      if (OnPingDocument() == null) return;
      RecordUndoEvent("Synchronize " + Name);
      ExpireOnModelEvent = !ExpireOnModelEvent;
      ExpireSolution(true);
    }

    public override bool Write(GH_IWriter writer)
    {
      if (!base.Write(writer))
        return false;

      // Writes the raw field so the user's preference survives even when the component cannot
      // synchronise.
      writer.SetBoolean("AutoUpdateState", _ExpireOnModelEvent);
      return true;
    }

    public override bool Read(GH_IReader reader)
    {
      if (!base.Read(reader))
        return false;

      // A missing key falls back to true, matching the field's initial value; the field is set
      // directly, so handlers are not toggled here.
      if (!reader.TryGetBoolean("AutoUpdateState", ref _ExpireOnModelEvent))
        _ExpireOnModelEvent = true;

      return true;
    }

    #endregion
  }
}
