/*
 * Holds edge analysis settings for one document. FromDoc caches a single instance per document in
 * its runtime data, and setters write edge type and color back to application settings and redraw
 * every document. ConduitVisible mirrors the inverted native suppression flag, and Zoom runs a
 * scripted zoom to naked or non-manifold edges.
 */
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.UI;

namespace Commands.UI.EdgeAnalysis
{
  public class EdgeAnalysisViewModel : ViewModel
  {
    uint m_DocumentSerialNumber=0;
    Eto.Drawing.Color m_ShowEdgeColor;
    int m_ShowEdges;
    public static EdgeAnalysisViewModel FromDoc(RhinoDoc doc)
    {
      if (null == doc)
        return null;
      // Keyed by this type, so the factory runs only on the first call for a document and later
      // calls return the same instance; a null document yields null.
      return doc.RuntimeData.GetValue(typeof(EdgeAnalysisViewModel), (rhinoDoc) => new EdgeAnalysisViewModel(rhinoDoc)) as EdgeAnalysisViewModel;
    }

    public EdgeAnalysisViewModel() { }

    EdgeAnalysisViewModel(RhinoDoc doc)
    {
      m_DocumentSerialNumber = doc.RuntimeSerialNumber;
      m_ShowEdges = ApplicationSettings.EdgeAnalysisSettings.ShowEdges;
      m_ShowEdgeColor = ApplicationSettings.EdgeAnalysisSettings.ShowEdgeColor.ToEto();
      AnalysisDisplayPanel.RedrawAllDocuments();
    }

    public uint DocumentSerialNumber
    {
      get { return m_DocumentSerialNumber; }
    }

    public Eto.Drawing.Color ShowEdgeColor
    {
      get => m_ShowEdgeColor;
      set
      {
        if (SetProperty(value, ref m_ShowEdgeColor, nameof(ShowEdgeColor)))
        {
          m_ShowEdgeColor = value;
          // The Eto color is converted to System.Drawing before being saved to application
          // settings.
          ApplicationSettings.EdgeAnalysisSettings.ShowEdgeColor = m_ShowEdgeColor.ToSystemDrawing();
          RaisePropertyChanged(nameof(ShowEdgeColor));
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    public int ShowEdges
    {
      get => m_ShowEdges;
      set
      {
        if (SetProperty(value, ref m_ShowEdges, nameof(ShowEdges)))
        {
          // Only 0 to 2 are saved and announced; ShowEdgesEnabled is raised too because it is
          // derived from ShowEdges, so switching to 0 disables the zoom button.
          if (0 <= value && 2 >= value)
          {
            ApplicationSettings.EdgeAnalysisSettings.ShowEdges = m_ShowEdges = value;
            RaisePropertyChanged(nameof(ShowEdges));
            RaisePropertyChanged(nameof(ShowEdgesEnabled));
            AnalysisDisplayPanel.RedrawAllDocuments();
          }
        }
      }
    }

    public bool ShowEdgesEnabled => ShowEdges != 0;

    /// <summary>
    /// Display state for edge analysis in the current document. Inverted representation of CRhinoVisualAnalysisMode.
    /// This is a bit awkward in event handling terms. In the GUI, turning edge display back on should raise a changed event. We can do this with an explicit call to RaisePropertyChanged.
    /// </summary>
    public bool ConduitVisible
    {
      get { return !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetEdgeDisplaySuppressed(DocumentSerialNumber); }
      set
      {
        // Setting true while the flag is suppressed reads false here, so the flag is cleared and a
        // change raised.
        if (value == ConduitVisible)
          return;

        UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetEdgeDisplaySuppressed(DocumentSerialNumber, !value);
        RaisePropertyChanged(nameof(ConduitVisible));
      }
    }

    public void SyncConduitVisibleFromState()
    {
      // Native state can change outside this class, so raising the change makes bindings re-read
      // the getter.
      RaisePropertyChanged(nameof(ConduitVisible));
    }

    bool m_bInGetObject = false;
    public void Zoom()
    {
      // m_bInGetObject blocks re-entry while the script runs; ShowEdges 1 runs ZoomNaked and 2
      // runs ZoomNonManifold.
      if (m_bInGetObject || ShowEdges == 0)
        return;
      m_bInGetObject = true;

      UnsafeNativeMethods.RHC_EnableMruCommandList(DocumentSerialNumber, false);
      if (1 == ShowEdges)
        RhinoApp.RunScript(DocumentSerialNumber, "'_ZoomNaked", true);
      else
        RhinoApp.RunScript(DocumentSerialNumber, "'_ZoomNonManifold", true);
      UnsafeNativeMethods.RHC_EnableMruCommandList(DocumentSerialNumber, true);
      m_bInGetObject = false;
    }
  }
}
