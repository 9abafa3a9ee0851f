/*
 * Holds per-document state for the environment-map analysis panel. Each choice is written to the
 * emap settings, and all documents are redrawn when a value actually changes. FromDoc builds one
 * instance per document on first request and keeps it in the document's runtime data. The list of
 * map file paths is read from settings and cached; methods that edit the list clear that cache so
 * the next FileNames read rebuilds it.
 */
using Rhino;
using Rhino.Display;
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Rhino.UI;

namespace Commands.UI.EmapAnalysis
{
	public class EmapAnalysisViewModel : ViewModel
	{
    private readonly uint m_DocumentSerialNumber;
    private bool m_BlendWithObjectColor;
    private bool m_ShowIsoparams;
    private int m_SelectedFileNameIndex = -1;

    private FileNameAbbreviation[]? m_FileNames;

    /// <summary>
    /// Seeds both toggles from saved settings, then redraws so views match them.
    /// </summary>
    private EmapAnalysisViewModel(RhinoDoc doc)
    {
      m_DocumentSerialNumber = doc.RuntimeSerialNumber;

      m_BlendWithObjectColor = ApplicationSettings.EmapAnalysisSettings.BlendWithObjectColor;
      m_ShowIsoparams = ApplicationSettings.EmapAnalysisSettings.ShowIsoparams;
      AnalysisDisplayPanel.RedrawAllDocuments();
    }

    public static EmapAnalysisViewModel? FromDoc(RhinoDoc doc)
    {
      // Returns the instance already stored in the document's runtime data, creating one only on
      // first request; a null doc gives null.
      return doc?.RuntimeData.GetValue(typeof(EmapAnalysisViewModel), rhinoDoc => new EmapAnalysisViewModel(rhinoDoc));
    }

    public EmapAnalysisViewModel()
    {
    }

    public uint DocumentSerialNumber => m_DocumentSerialNumber;

    public bool BlendWithObjectColor
    {
      get => m_BlendWithObjectColor;
      set
      {
        // SetProperty reports true only on a real change, so repeated assignments skip the
        // settings write and the redraw.
        if (SetProperty(value, ref m_BlendWithObjectColor))
        {
          ApplicationSettings.EmapAnalysisSettings.BlendWithObjectColor = m_BlendWithObjectColor;
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    public bool ShowIsoparams
    {
      get => m_ShowIsoparams;
      set
      {
        if (SetProperty(value, ref m_ShowIsoparams))
        {
          ApplicationSettings.EmapAnalysisSettings.ShowIsoparams = m_ShowIsoparams;
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    public int SelectedFileNameIndex
    {
      get
      {
        // -1 marks the selection as unresolved. The saved file name is matched against the cached
        // list, and if several entries match, the last one wins. With no match the index stays -1,
        // so every get rescans.
        if (-1 == m_SelectedFileNameIndex)
        {
          int count = FileNames.Length;
          string value = ApplicationSettings.EmapAnalysisSettings.FileName;
          for (int i = 0; i < count; i++)
          {
            if (value.CompareTo(m_FileNames![i].m_path) == 0)
            {
              m_SelectedFileNameIndex = i;
            }
          }
        }

        return m_SelectedFileNameIndex;
      }
      set
      {
        // The new value is stored even when out of range, but only an index inside FileNames is
        // saved to settings and redrawn; -1 or Length is kept without being persisted.
        if (SetProperty(value, ref m_SelectedFileNameIndex) && m_SelectedFileNameIndex >= 0 && m_SelectedFileNameIndex < FileNames.Length)
        {
          ApplicationSettings.EmapAnalysisSettings.FileName = m_FileNames![m_SelectedFileNameIndex].m_path;
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    public void SetFileName(string filename)
    {
      ApplicationSettings.EmapAnalysisSettings.FileName = filename;
      // Clearing the cache and the index makes the next SelectedFileNameIndex read search the
      // rebuilt list for this name.
      m_FileNames = null;
      m_SelectedFileNameIndex = -1;
    }

    public FileNameAbbreviation[] FileNames
    {
      get
      {
        if (m_FileNames == null)
        {
          string[] paths = ApplicationSettings.EmapAnalysisSettings.GetFileNames();
          int count = paths.Length;
          m_FileNames = new FileNameAbbreviation[count];
          for (int i = 0; i < count; i++)
            m_FileNames[i] = new FileNameAbbreviation(paths[i]);
        }

        return m_FileNames;
      }
    }

    public void AdjustMesh()
    {
      RhinoDoc? doc = RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber);
      if (doc is null)
        return;

      Guid mode_id = VisualAnalysisMode.RhinoEmapAnalysisModeId;
      VisualAnalysisMode.AdjustAnalysisMeshes(doc, mode_id);
    }

    public void RemoveFileName(string path)
    {
      List<string> names = new List<string>(ApplicationSettings.EmapAnalysisSettings.GetFileNames());
      // Matching ignores case, so every entry equal to path in any casing is dropped.
      names.RemoveAll(f => string.Equals(f, path, StringComparison.OrdinalIgnoreCase));
      ApplicationSettings.EmapAnalysisSettings.SetFileNames(names);
      m_FileNames = null;
    }

    public void RestoreDefaults()
    {
      string[] existing = ApplicationSettings.EmapAnalysisSettings.GetFileNames();
      // Defaults go ahead of the existing entries instead of replacing them.
      ApplicationSettings.EmapAnalysisSettings.SetFileNames(ApplicationSettings.EmapAnalysisSettings.GetDefaultFileNames().Concat(existing));
      m_FileNames = null;
      m_SelectedFileNameIndex = -1;
    }

    public class FileNameAbbreviation
    {
      public string m_path;
      public FileNameAbbreviation(string path)
      {
        m_path = path;
      }
      public override string ToString()
      {
        // Shows only the last path segment; a path ending in maps/steel.png displays as steel.png.
        return new FileInfo(m_path).Name;
      }
    }

    public bool ConduitVisible
    {
      // Visible is the inverse of the native suppressed flag for this document's serial number.
      get => !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetEmapDisplaySuppressed(DocumentSerialNumber);
      set
      {
        if (value == ConduitVisible)
          return;

        UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetEmapDisplaySuppressed(
          DocumentSerialNumber,
          !value
        );

        // Notify Eto UI binding
        RaisePropertyChanged(nameof(ConduitVisible));
      }
    }
    /// <summary>
    /// Re-raises the change without touching native state, so bound controls re-read ConduitVisible
    /// after the flag changed outside this setter.
    /// </summary>
    public void SyncConduitVisibleFromState()
    {
      RaisePropertyChanged(nameof(ConduitVisible));
    }
  }
}
