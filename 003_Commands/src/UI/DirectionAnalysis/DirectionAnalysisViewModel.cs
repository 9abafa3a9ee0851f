/*
 * Keeps per-document state for a direction analysis panel. It mirrors the application's direction
 * analysis settings (direction, U, V, color) into bindable properties, writing each change back to
 * the settings and redrawing. It also counts the selected objects that are in direction analysis
 * mode, by kind, to decide which flip and swap buttons are enabled. FromDoc yields one instance
 * per document. Start scans the selection and subscribes to selection, document and command-end
 * events, whose handlers rebuild or zero the counts; Stop removes the same handlers.
 */
using Eto.Drawing;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using System;

namespace Commands.UI.DirectionAnalysis
{
  public class DirectionAnalysisViewModel : ViewModel
  {
    /// <summary>
    /// The document is looked up by this serial number instead of being held, and the number scopes
    /// the native calls and filters incoming events.
    /// </summary>
    private uint m_DocumentSerialNumber;
    private Color m_Color;
    private bool m_Direction;
    private bool m_U;
    private bool m_V;
    /// <summary>
    /// Set while RunScriptNoMRU is running so that a nested call returns at once.
    /// </summary>
    private bool m_bInGetObject;

    /// <summary>
    /// Per-button counts of qualifying selected objects, rebuilt by Add on every rescan.
    /// </summary>
    private int m_nShowDir;
    private int m_nShowU;
    private int m_nShowV;
    private int m_nShowSwapUV;

    /// <summary>
    /// Selected curves and meshes; any nonzero count disables the U, V and swap buttons.
    /// </summary>
    private int m_nMeshCt;
    private int m_nCurveCt;

    /// <summary>
    /// GetValue returns the instance already stored for this document or creates one with the
    /// factory, so each document gets a single view model; a null document returns null.
    /// </summary>
    public static DirectionAnalysisViewModel FromDoc(RhinoDoc doc)
    {
      return doc?.RuntimeData.GetValue(typeof(DirectionAnalysisViewModel), rhinoDoc =>
          {
            return new DirectionAnalysisViewModel(rhinoDoc);
          }) as DirectionAnalysisViewModel;
    }

    public DirectionAnalysisViewModel()
    {
    }

    /// <summary>
    /// Initial values come from the persisted settings, and the counts stay zero until Start
    /// rescans.
    /// </summary>
    private DirectionAnalysisViewModel(RhinoDoc doc)
    {
      m_DocumentSerialNumber = doc.RuntimeSerialNumber;
            m_Direction = Rhino.ApplicationSettings.DirectionAnalysisSettings.Direction;
            m_U = Rhino.ApplicationSettings.DirectionAnalysisSettings.U;
            m_V = Rhino.ApplicationSettings.DirectionAnalysisSettings.V;
      m_Color = Rhino.ApplicationSettings.DirectionAnalysisSettings.Color.ToEto();
      m_nShowDir = m_nShowU = m_nShowV = m_nShowSwapUV = 0;

      AnalysisDisplayPanel.RedrawAllDocuments();
    }

    public uint DocumentSerialNumber { get { return m_DocumentSerialNumber; } }

    public Color Color
    {
      get { return m_Color; }
      set
      {
        // SetProperty returns true only for a real change, so the settings write, notification and
        // redraw are skipped when the same color is assigned again.
        if (SetProperty(value, ref m_Color))
        {
          Rhino.ApplicationSettings.DirectionAnalysisSettings.Color = m_Color.ToSystemDrawing();
          RaisePropertyChanged(nameof(Color));
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    public bool Direction
    {
      get { return m_Direction; }
      set
      {
        if (SetProperty(value, ref m_Direction))
        {
                    Rhino.ApplicationSettings.DirectionAnalysisSettings.Direction = m_Direction;
                    RaisePropertyChanged(nameof(Direction));
          // FlipDirEnable reads m_Direction, so its binding is notified as well.
          RaisePropertyChanged(nameof(FlipDirEnable));
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    public bool U
    {
      get { return m_U; }
      set
      {
        if (SetProperty(value, ref m_U))
        {
                    Rhino.ApplicationSettings.DirectionAnalysisSettings.U = m_U;
                    RaisePropertyChanged(nameof(U));
          RaisePropertyChanged(nameof(FlipUEnable));
          // SwapUVEnable needs both U and V, so a change to either re-notifies it.
          RaisePropertyChanged(nameof(SwapUVEnable));
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    public bool V
    {
      get { return m_V; }
      set
      {
        if (SetProperty(value, ref m_V))
        {
                    Rhino.ApplicationSettings.DirectionAnalysisSettings.V = m_V;
                    RaisePropertyChanged(nameof(V));
          RaisePropertyChanged(nameof(FlipVEnable));
          RaisePropertyChanged(nameof(SwapUVEnable));
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    public int ShowDirCount { get { return m_nShowDir; } }
    public bool FlipDirEnable
    {
      // For example, with Direction on and two open surfaces selected, ShowDirCount is 2 and the
      // button is enabled.
      get { return m_Direction && 0 < ShowDirCount; }
    }
    public int ShowUCount { get { return m_nShowU; } }
    public bool FlipUEnable
    {
      // For example, with U on, a single-face brep and a curve selected, ShowUCount is 1 but
      // m_nCurveCt is 1, so the button stays disabled.
      get { return m_U && 0 < ShowUCount && m_nMeshCt == 0 && m_nCurveCt == 0; }
    }
    public int ShowVCount { get { return m_nShowV; } }
    public bool FlipVEnable
    {
      get { return m_V && 0 < ShowVCount && m_nMeshCt == 0 && m_nCurveCt == 0; }
    }
    public int ShowSwapUVCount { get { return m_nShowSwapUV; } }
    public bool SwapUVEnable
    {
      get { return m_U && m_V && 0 < ShowSwapUVCount && m_nMeshCt == 0 && m_nCurveCt == 0; }
    }

    public bool ConduitVisible
    {
      get
      {
        // The native flag records suppression, which is the inverse of visibility.
        return false == UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetDirectionDisplaySuppressed(DocumentSerialNumber);
      }
      set
      {
        // Returning on an unchanged value avoids a native call and a redundant notification.
        if (value == ConduitVisible)
          return;

        UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetDirectionDisplaySuppressed(DocumentSerialNumber, !value);
        RaisePropertyChanged(nameof(ConduitVisible));
      }
    }

    /// <summary>
    /// Re-raising the notification makes bindings re-read the native flag after it changes outside
    /// this setter.
    /// </summary>
    public void SyncConduitVisibleFromState()
    {
      RaisePropertyChanged(nameof(ConduitVisible));
    }


    public void RunScriptNoMRU(string script)
    {
      // The recent-command list is switched off while the script runs and switched back on
      // afterwards, so scripts started from the panel do not appear there.
      if (m_bInGetObject)
        return;
      m_bInGetObject = true;
      UnsafeNativeMethods.RHC_EnableMruCommandList(DocumentSerialNumber, false);
      RhinoApp.RunScript(DocumentSerialNumber, script, true);
      UnsafeNativeMethods.RHC_EnableMruCommandList(DocumentSerialNumber, true);
      m_bInGetObject = false;
    }

    /// <summary>
    /// Rescanning before subscribing makes the counts match the current selection. Stop must be
    /// called later, because static events keep a reference to this instance.
    /// </summary>
    public void Start()
    {
      RescanSelectedObjects();
      RhinoDoc.SelectObjects += OnSelectObjects;
      RhinoDoc.DeselectObjects += OnDeselectObjects;
      RhinoDoc.DeselectAllObjects += OnDeselectAllObjects;
      RhinoDoc.CloseDocument += OnCloseDocument;
      RhinoDoc.NewDocument += OnNewDocument;
      Command.EndCommand += OnEndCommand;
    }

    public void Stop()
    {
      RhinoDoc.SelectObjects -= OnSelectObjects;
      RhinoDoc.DeselectObjects -= OnDeselectObjects;
      RhinoDoc.DeselectAllObjects -= OnDeselectAllObjects;
      RhinoDoc.CloseDocument -= OnCloseDocument;
      RhinoDoc.NewDocument -= OnNewDocument;
      Command.EndCommand -= OnEndCommand;
    }

    public void RescanSelectedObjects()
    {
      // Zeroing first keeps repeated scans from accumulating; if the document no longer exists,
      // the counts stay zero and the buttons still refresh.
      m_nShowDir = m_nShowU = m_nShowV = m_nShowSwapUV = m_nMeshCt = m_nCurveCt = 0;
      var doc = RhinoDoc.FromRuntimeSerialNumber(m_DocumentSerialNumber);
      if (doc != null)
      {
        // Only normal, selected objects are enumerated.
        var settings = new ObjectEnumeratorSettings
        {
          NormalObjects = true,
          SelectedObjectsFilter = true
        };
        var objs = doc.Objects.GetObjectList(settings);
        foreach (var obj in objs)
          Add(obj);
      }
      UpdateButtons();
    }

    private void UpdateButtons()
    {
      RaisePropertyChanged(nameof(FlipDirEnable));
      RaisePropertyChanged(nameof(FlipUEnable));
      RaisePropertyChanged(nameof(FlipVEnable));
      RaisePropertyChanged(nameof(SwapUVEnable));
    }

    /// <summary>
    /// Zeroes the counts without enumerating objects when the selection or document is known to be
    /// gone.
    /// </summary>
    private void Reset()
    {
      m_nShowDir = m_nShowU = m_nShowV = m_nShowSwapUV = m_nMeshCt = m_nCurveCt = 0;
      UpdateButtons();
    }

    private bool IsValidArgsDocument(RhinoDoc doc)
    {
      if (doc == null)
        return false;
      return (doc.RuntimeSerialNumber == m_DocumentSerialNumber);
    }

    private bool ObjectSelectionEventArgsAreValid(RhinoObjectSelectionEventArgs args)
    {
      // Events are ignored during a command, because OnEndCommand rescans afterwards, and while
      // undo recording is active.
      return false == Command.InCommand() && IsValidArgsDocument(args.Document) && false == args.Document.UndoRecordingIsActive;
    }

    private void Add(RhinoObject obj)
    {
      if (obj == null)
        return;
      // Objects not shown in direction analysis mode add nothing to any count.
      var analysisMode = VisualAnalysisMode.Find(VisualAnalysisMode.RhinoDirectionAnalysisModeId);
      if (!obj.InVisualAnalysisMode(analysisMode))
        return;
      var objType = obj.ObjectType;
      switch (objType)
      {
        // Curves and meshes count only toward the direction button, and they also block U, V and
        // swap.
        case Rhino.DocObjects.ObjectType.Curve:
          m_nCurveCt++;
          m_nShowDir++;
          break;
        case Rhino.DocObjects.ObjectType.Mesh:
          m_nMeshCt++;
          m_nShowDir++;
          break;
        case Rhino.DocObjects.ObjectType.Extrusion:
          {
            var extrusionObject = obj as ExtrusionObject;
            // Solid extrusions are skipped. Open ones count for direction, and for U, V and swap
            // only when there is one profile that is not a polyline and is not a multi-segment
            // polycurve. For example, an open extrusion of an arc raises all four counts, but one
            // of a rectangle raises only ShowDirCount.
            if (extrusionObject != null && !extrusionObject.IsSolid)
            {
              m_nShowDir++;
              var extrusionGeometry = extrusionObject.ExtrusionGeometry;
              if (extrusionGeometry != null && 1 == extrusionGeometry.ProfileCount)
              {
                var profile = extrusionGeometry.Profile3d(0, 0.0);
                if (profile != null && !profile.IsPolyline())
                {
                  var pc = profile as PolyCurve;
                  if (pc == null || 1 == pc.SegmentCount)
                  {
                    m_nShowU++;
                    m_nShowV++;
                    m_nShowSwapUV++;
                  }
                }
              }
            }
            break;
          }
        case Rhino.DocObjects.ObjectType.Brep:
          {
            var brepObject = obj as BrepObject;
            if (brepObject != null)
            {
              var brep = brepObject.BrepGeometry;
              // Direction counts only breps with no solid orientation, while any single-face brep
              // counts for U, V and swap, whether or not it is solid.
              if (brep != null && Rhino.Geometry.BrepSolidOrientation.None == brep.SolidOrientation)
                m_nShowDir++;
              if (1 == brep.Faces.Count)
              {
                m_nShowU++;
                m_nShowV++;
                m_nShowSwapUV++;
              }
            }
            break;
          }
      }
    }

    private void OnSelectObjects(object sender, RhinoObjectSelectionEventArgs args)
    {
      if (!ObjectSelectionEventArgsAreValid(args))
        return;
      // A full rescan runs only when an object in the event is in direction analysis mode.
      if (EventTouchesAnalyzedObject(args))
        RescanSelectedObjects();
    }

    private void OnDeselectObjects(object sender, RhinoObjectSelectionEventArgs args)
    {
      if (!ObjectSelectionEventArgsAreValid(args))
        return;
      if (EventTouchesAnalyzedObject(args))
        RescanSelectedObjects();
    }

    /// <summary>
    /// Returns true as soon as any non-null object in the event is in direction analysis mode.
    /// </summary>
    private static bool EventTouchesAnalyzedObject(RhinoObjectSelectionEventArgs args)
    {
      var analysisMode = VisualAnalysisMode.Find(VisualAnalysisMode.RhinoDirectionAnalysisModeId);
      foreach (var obj in args.RhinoObjects)
      {
        if (obj != null && obj.InVisualAnalysisMode(analysisMode))
          return true;
      }
      return false;
    }

    /// <summary>
    /// There is no document check here, so deselect-all in any document zeroes these counts.
    /// </summary>
    private void OnDeselectAllObjects(object sender, RhinoDeselectAllObjectsEventArgs args)
    {
      Reset();
    }

    /// <summary>
    /// Rescanning after each command in this document picks up selection changes that were ignored
    /// while it ran.
    /// </summary>
    private void OnEndCommand(object sender, CommandEventArgs args)
    {
      if (!IsValidArgsDocument(args.Document))
        return;
      RescanSelectedObjects();
    }

    /// <summary>
    /// Closing any document zeroes the counts, whichever document it is.
    /// </summary>
    private void OnCloseDocument(object sender, DocumentEventArgs args)
    {
      Reset();
    }

    private void OnNewDocument(object sender, DocumentEventArgs args)
    {
      Reset();
    }
  }
}
