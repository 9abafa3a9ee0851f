using Eto.Forms;
using Rhino.DocObjects;
using Rhino.UI;
using System.Linq;

namespace Commands.UI.EndAnalysis
{
  public class EndAnalysisViewModel : ViewModel
  {
    uint m_DocumentSerialNumber;
    Eto.Drawing.Color m_EndColor;
    bool m_OpenCurveStarts;
    bool m_OpenCurveEnds;
    bool m_ClosedCurveSeams;
    bool m_PolycurveJoints;

    // Rhino.InputGetObject uses a modal dialog and because of that, we need to make sure we
    // don't get into an execute function until a getObject completes.
    // This looks kind of hokey, but is pretty efficient. Should be safe as long as this
    // class is only used from the main thread. I expect that to be the case with everything
    // in this panel being Rhino command button handlers.
    bool m_bInGetObject = false;

    /// <summary>
    /// Returns null for a null document; otherwise one instance per document, created on first
    /// request and reused afterwards.
    /// </summary>
    public static EndAnalysisViewModel FromDoc(Rhino.RhinoDoc doc)
    {
      return doc?.RuntimeData.GetValue(typeof(EndAnalysisViewModel), (rhinoDoc) =>
      {
        return new EndAnalysisViewModel(rhinoDoc);
      });
    }

    public EndAnalysisViewModel()
    {
    }

    EndAnalysisViewModel(Rhino.RhinoDoc doc)
    {
      m_DocumentSerialNumber = doc.RuntimeSerialNumber;
      // Each new instance starts from the shared application settings, so all documents share the
      // same choices and colour.
      m_EndColor = Rhino.UI.EtoExtensions.ToEto(Rhino.ApplicationSettings.EndAnalysisSettings.Color);
      m_OpenCurveStarts = Rhino.ApplicationSettings.EndAnalysisSettings.OpenStarts;
      m_OpenCurveEnds = Rhino.ApplicationSettings.EndAnalysisSettings.OpenEnds;
      m_ClosedCurveSeams = Rhino.ApplicationSettings.EndAnalysisSettings.ClosedSeams;
      m_PolycurveJoints = Rhino.ApplicationSettings.EndAnalysisSettings.PolycurveJoints;
      // update display mode
      AnalysisDisplayPanel.RedrawAllDocuments();
    }

    public uint DocumentSerialNumber
    {
      get { return m_DocumentSerialNumber; }
    }

    public Eto.Drawing.Color EndColor
    {
      get { return m_EndColor; }
      set
      {
        // The extra assignment and raise repeat what SetProperty does; the settings write and
        // redraw run only when the value really changed.
        if (SetProperty(value, ref m_EndColor))
        {
          m_EndColor = value;
          Rhino.ApplicationSettings.EndAnalysisSettings.Color = Rhino.UI.EtoExtensions.ToSystemDrawing(m_EndColor);
          RaisePropertyChanged(nameof(EndColor));
          // update display mode
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    public bool OpenCurveStarts
    {
      get { return m_OpenCurveStarts; }
      set
      {
        if (SetProperty(value, ref m_OpenCurveStarts))
        {
          Rhino.ApplicationSettings.EndAnalysisSettings.OpenStarts = m_OpenCurveStarts;
          RaisePropertyChanged(nameof(OpenCurveStarts));
          // ZoomEndsEnabled is derived from the four flags, so each flag setter raises it too or
          // the Zoom button keeps a stale state.
          RaisePropertyChanged(nameof(ZoomEndsEnabled));

          // update display mode
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    public bool OpenCurveEnds
    {
      get { return m_OpenCurveEnds; }
      set
      {
        if (SetProperty(value, ref m_OpenCurveEnds))
        {
          Rhino.ApplicationSettings.EndAnalysisSettings.OpenEnds = m_OpenCurveEnds;
          RaisePropertyChanged(nameof(OpenCurveEnds));
          RaisePropertyChanged(nameof(ZoomEndsEnabled));

          // update display mode
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    public bool ClosedCurveSeams
    {
      get { return m_ClosedCurveSeams; }
      set
      {
        if (SetProperty(value, ref m_ClosedCurveSeams))
        {
          Rhino.ApplicationSettings.EndAnalysisSettings.ClosedSeams = m_ClosedCurveSeams;
          RaisePropertyChanged(nameof(ClosedCurveSeams));
          RaisePropertyChanged(nameof(ZoomEndsEnabled));

          // update display mode
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    public bool PolycurveJoints
    {
      get { return m_PolycurveJoints; }
      set
      {
        if (SetProperty(value, ref m_PolycurveJoints))
        {
          Rhino.ApplicationSettings.EndAnalysisSettings.PolycurveJoints = m_PolycurveJoints;
          RaisePropertyChanged(nameof(PolycurveJoints));
          RaisePropertyChanged(nameof(ZoomEndsEnabled));

          // update display mode
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    public bool ZoomEndsEnabled
    {
      get
      {
        // False only when all four kinds are off.
        return m_OpenCurveStarts || m_OpenCurveEnds || m_ClosedCurveSeams || m_PolycurveJoints;
      }
    }

    /// <summary>
    /// Runs a script on the document's command line with the recent command list disabled.
    /// </summary>
    public void RunScript(string script, bool bWaitForCommandCompletion = true)
    {
      // While a script is running, a call that waits for completion is dropped; one with
      // bWaitForCommandCompletion false runs anyway.
      if (m_bInGetObject)
      {
        if (bWaitForCommandCompletion)
          return; // ignore input if we're in the middle of a modal getObject
      }
      // The flag is set before and cleared after the script, so any reentrant call during the
      // modal pick sees it set.
      m_bInGetObject = true;
      // The recent command list is switched off around the script so panel actions do not appear
      // in it, then switched back on.
      UnsafeNativeMethods.RHC_EnableMruCommandList(DocumentSerialNumber, false);
      Rhino.RhinoApp.RunScript(DocumentSerialNumber, script, true);
      UnsafeNativeMethods.RHC_EnableMruCommandList(DocumentSerialNumber, true);
      m_bInGetObject = false;
    }

    public void Zoom()
    {
      // With no point kinds chosen there is nothing to zoom to.
      if (!ZoomEndsEnabled) return;

      // If we've got a _GetObject active, then running a command line script will
      // exit getobject.
      if (!m_bInGetObject)
        RunScript("'_ZoomEnds");
      else
        Rhino.RhinoApp.RunScript(DocumentSerialNumber, "/_Current", true);
    }

    public void DetermineRightClickCheckStates(Eto.Forms.Control control)
    {
      EndAnalysisCheckBox cb = control as EndAnalysisCheckBox;
      if (null != cb)
      {
        // Exactly one of these is true for a known ID; an unknown ID leaves all four false.
        bool bOpenStarts = (cb.ID == "OpenCurveStarts");
        bool bOpenEnds = (cb.ID == "OpenCurveEnds");
        bool bClosedSeams = (cb.ID == "ClosedCurveSeams");
        bool bPolyJoints = (cb.ID == "PolycurveJoints");

        // if only this option is currently on and the user right clicked, turn all options on
        if (bOpenStarts == OpenCurveStarts && bOpenEnds == OpenCurveEnds 
          && bClosedSeams == ClosedCurveSeams && bPolyJoints == PolycurveJoints)
          bPolyJoints = bClosedSeams = bOpenEnds = bOpenStarts = true;
        // Each setter writes its setting and redraws separately, so one right-click may redraw up
        // to four times.
        OpenCurveStarts = bOpenStarts;
        OpenCurveEnds = bOpenEnds;
        ClosedCurveSeams = bClosedSeams;
        PolycurveJoints = bPolyJoints;
      }
    }

    /// <summary>
    /// Suppresses the end display without removing the visual analysis mode
    /// from the objects.
    /// 
    /// The advantage of this method is an object keeps the display mode even
    /// if it is part of a block that gets swapped out with another
    /// </summary>
    public bool ConduitVisible
    {
      get { return !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetEndDisplaySuppressed(DocumentSerialNumber); }
      set
      {
        // Reads the native flag, so no event is raised when nothing changed.
        if (value == ConduitVisible)
          return;
        // The native flag stores suppression, the inverse of visibility.
        UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetEndDisplaySuppressed(DocumentSerialNumber, !value);
        RaisePropertyChanged(nameof(ConduitVisible));
      }
    }

    public void SyncConduitVisibleFromState()
    {
      // Raised unconditionally because the native state may have changed without going through the
      // setter.
      RaisePropertyChanged(nameof(ConduitVisible));
    }
  }
}
