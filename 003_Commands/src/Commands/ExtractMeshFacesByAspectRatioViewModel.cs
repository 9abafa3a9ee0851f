/*
 * Holds the state of an aspect-ratio face session for one mesh: the threshold, the mode, and the
 * indices of faces whose aspect ratio is at or above the threshold. Any change to Mode or
 * AspectRatio triggers UpdateView, which rebuilds that list, reports the count on the prompt and
 * redraws the highlight lines. The same object drives either the Eto dialog panel, which binds to
 * it, or a command-line option loop. The caller reads the final threshold, mode and filled list
 * afterwards.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.UI;
using Rhino.UI.Forms;
using Eto.Forms;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands
{
  class ExtractMeshFacesByAspectRatioViewModel : ViewModel
  {
    readonly ExtractMeshFacesByAspectRatioDlg m_dlg;
    readonly HilightMesh m_hilights = new HilightMesh();
    readonly RhinoDoc m_doc;
    readonly Rhino.Geometry.Mesh m_mesh;
    /// <summary>
    /// Shared with the calling command, which reads the indices after the session ends.
    /// </summary>
    readonly List<int> m_index_array;
    private double m_aspect_ratio;
    private CommandMode m_mode;

    public CommandMode Mode
    {
      get { return m_mode; }
      set
      {
        SetProperty(value, ref m_mode, nameof(Mode));
      }
    }

    public double AspectRatio
    {
      get { return m_aspect_ratio; }
      set { SetProperty(value, ref m_aspect_ratio, nameof(AspectRatio)); }
    }

    public ExtractMeshFacesByAspectRatioViewModel(RhinoDoc doc, Rhino.Geometry.Mesh mesh, List<int> idxArray, CommandMode mode, double aspectRatio = -1.0)
    {
      Mode = mode;
      m_doc = doc;
      m_index_array = idxArray;
      m_mesh = mesh;
      // Zero or a negative value, such as the -1.0 default, means no stored threshold, so one is
      // estimated from the mesh.
      if (0.0 >= aspectRatio)
        GetStartingAspectRatio();
      else
        m_aspect_ratio = aspectRatio;
      // Built after the ratio is known so that the dialog's starting increment can be derived from
      // it.
      m_dlg = new ExtractMeshFacesByAspectRatioDlg(mode, ExtractMeshFacesByEdgeLengthViewModel.GetIncrement(AspectRatio))
      {
        DataContext = this
      };

      // Subscribed last, so the Mode and AspectRatio assignments above cause no refresh. Mode is
      // assigned before the document and mesh are stored.
      PropertyChanged += (sender, e) =>
      {
        UpdateView();
      };
    }

    public void GetStartingAspectRatio()
    {
      double tot_dev = 0.0;
      int div = 0;
      int count = m_mesh.Faces.Count;
      // Samples about ten faces spread across the mesh. Example: 25 faces give a step of 2,
      // sampling faces 0, 2, ..., 24, so 13 values are averaged. 5 faces give a step of 1 and all
      // 5 are used. With no faces the result is 0.
      int delta = count / 10;
      if (delta < 1) delta = 1;
      for (int i = 0; i < count; i+=delta)
      {
        tot_dev += m_mesh.Faces.GetFaceAspectRatio(i);
        div++;
      }
      if(div > 1)
        tot_dev /=div;
      AspectRatio = tot_dev;
    }

    void MakeAspectRatioFaceList()
    {
      if (null == m_mesh)
        return;
      m_index_array.Clear();
      var count = m_mesh.Faces.Count;
      var ratio = AspectRatio;
      for (int i = 0; i < count; i++)
      {
        // A face is kept when its ratio meets or exceeds the threshold, so raising the threshold
        // selects fewer faces.
        if (ratio <= m_mesh.Faces.GetFaceAspectRatio(i))
          m_index_array.Add(i);
      }
    }

    public bool GetFaceAspectRatio(bool bAcceptNumber)
    {
      // Highlights are off while picking. The AspectRatio assignment at the end refreshes the
      // view, which turns them back on.
      m_hilights.Enabled = false;
      m_doc.Views.Redraw();
      var go = new GetObject();
      if (bAcceptNumber)
      {
        go.AcceptNumber(true, true);
        go.SetDefaultNumber(AspectRatio);
      }
      go.SetCommandPrompt(Localization.LocalizeString("Select mesh face", 327));
      go.GeometryFilter = Rhino.DocObjects.ObjectType.MeshFace;
      GetResult rc = go.Get();
      double ratio;
      if (GetResult.Number != rc)
      {
        // A pick that is not a mesh face leaves the threshold unchanged and returns false.
        if (1 > go.Objects().Length)
          return false;
        if (ComponentIndexType.MeshFace != go.Objects()[0].GeometryComponentIndex.ComponentIndexType)
          return false;
        var mesh = go.Objects()[0].Mesh();
        if (null == mesh)
          return false;
        ratio = mesh.Faces.GetFaceAspectRatio(go.Objects()[0].GeometryComponentIndex.Index);
      }
      else
        ratio = go.Number();

      AspectRatio = ratio;
      return true;
    }

 
    public Rhino.Commands.Result AddDisplayLinesToDoc(ObjectAttributes attribs)
    {
      return ExtractMeshFacesByDraftAngleViewModel.AddDisplayLinesToDoc(attribs, m_doc, m_hilights, true);
    }

    public void UpdateView()
    {
      // The document selection and old highlights are cleared before the list is rebuilt. Then the
      // new count and lines are shown.
      m_doc.Objects.UnselectAll();
      m_hilights.Enabled = false;
      MakeAspectRatioFaceList();
      RhinoApp.SetCommandPrompt(string.Format(Localization.LocalizeString("Selected {0} faces", 328), m_index_array.Count));
      m_hilights.MakeFaceLines(m_mesh, m_index_array, Mode);
      m_hilights.Enabled = true;
      m_doc.Views.Redraw();
    }

    public Rhino.Commands.Result Dialog()
    {
      string title;
      string default_btn;
      switch (Mode)
      {
        case CommandMode.Collapse:
          title = Localization.LocalizeString("Collapse Mesh Faces by Aspect Ratio", 525);
          default_btn = Localization.LocalizeString("Collapse", 307);
          break;
        case CommandMode.SelectFaces:        
          title = Localization.LocalizeString("Select Mesh Faces by Aspect Ratio", 524);
          default_btn = Localization.LocalizeString("Select", 618);
          break;
        default:        
          title = Localization.LocalizeString("Extract Mesh Faces by Aspect Ratio", 526);
          default_btn = Localization.LocalizeString("Extract", 289);
          break;
      }
      var dlg = new CommandDialog { Title = title, Content = m_dlg };
      dlg.DefaultButton.Text = default_btn;
      var rc = dlg.ShowSemiModal(m_doc, RhinoEtoApp.MainWindow);
      // Highlights are turned off after the dialog closes, whatever its result.
      m_hilights.Enabled = false;
      m_doc.Views.Redraw();
      return rc;
    }

    public Rhino.Commands.Result CommandLine()
    {
      Rhino.Commands.Result result = Rhino.Commands.Result.Success;

      // The border and copy options appear only in extract-type modes. Select and Collapse
      // sessions offer only the ratio.
      bool bShowBorderEdges = (CommandMode.Border == Mode);
      bool bSelectOrCollapse = (CommandMode.SelectFaces == Mode || CommandMode.Collapse == Mode);
      bool bMakeCopy = (CommandMode.CopyFaces == Mode);
      Rhino.Input.Custom.GetOption go = new Rhino.Input.Custom.GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("Press Enter when done", 329));
      go.AcceptNothing(true);
      go.AcceptNumber(true, false);
      while (result == Rhino.Commands.Result.Success)
      {
        // -1 marks an option not added on this pass, so it cannot match the chosen option's index.
        int opt_border = -1;
        int opt_copy = -1;

        // Options are rebuilt on each pass because their labels show the current ratio and the
        // toggles shown depend on the mode.
        go.ClearCommandOptions();
        int abs_tol_option_index = go.AddOption(Localization.LocalizeCommandOptionName("AspectRatio", 342), AspectRatio.ToString(CultureInfo.InvariantCulture));
        var boolBorder = new Rhino.Input.Custom.OptionToggle(bShowBorderEdges, Localization.LocalizeCommandOptionValue("No", 456), Localization.LocalizeCommandOptionValue("Yes", 457));
        var boolCopy = new Rhino.Input.Custom.OptionToggle(bMakeCopy, Localization.LocalizeCommandOptionValue("No", 458), Localization.LocalizeCommandOptionValue("Yes", 459));
        if (!bSelectOrCollapse)
        {
          opt_border = go.AddOptionToggle(Localization.LocalizeCommandOptionName("BorderOnly", 343), ref boolBorder);
          if (!bShowBorderEdges)
          {
            opt_copy = go.AddOptionToggle(Localization.LocalizeCommandOptionName("MakeCopy", 344), ref boolCopy);
          }
        }

        GetResult get_rc = go.Get();
        // Enter ends the loop with the ratio as it is.
        result = get_rc == GetResult.Nothing ? Rhino.Commands.Result.Success : go.CommandResult();
        // Cancel, or any other non-success result, leaves the loop and is returned.
        if (result != Rhino.Commands.Result.Success)
          break;

        if (get_rc == GetResult.Option && null != go.Option())
        {
          // Choosing the ratio option starts a face pick that also accepts a typed number.
          if (abs_tol_option_index == go.Option().Index)
            GetFaceAspectRatio(true);

          else if (opt_border == go.Option().Index)
          {
            bShowBorderEdges = boolBorder.CurrentValue;
            // Turning on border only drops the copy setting, and the copy option is hidden on the
            // next pass.
            bMakeCopy = false;
            Mode = bShowBorderEdges ? CommandMode.Border : CommandMode.Extract;
          }

          else if (opt_copy == go.Option().Index)
          {
            bMakeCopy = boolCopy.CurrentValue;
            Mode = bMakeCopy ? CommandMode.CopyFaces : CommandMode.Extract;
          }
        }
        else if (GetResult.Number == get_rc)
        {
          // A number typed at the main prompt becomes the threshold and triggers a refresh.
          AspectRatio = go.Number();
        }
        else if (get_rc == GetResult.Nothing || get_rc == GetResult.Cancel)
          break;
      }
      m_hilights.Enabled = false;
      m_doc.Views.Redraw();
      return result;
    }

  }
}
