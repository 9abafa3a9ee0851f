/*
 * Provides the MoveUVN command and its per-document panel, which nudges selected control-point
 * grips along a surface's U, V and normal directions and smooths them. The command opens the
 * panel, or, when the panel is showing and a grip list has been handed in through ObjList, commits
 * the moved grips back to their owner objects. The panel binds to a view model stored in the
 * document's runtime data, so every panel for that document shares one set of settings. Slider
 * drags and arrow buttons call into the view model. When a slider is released, the panel commits
 * the change and resets the slider to zero.
 */
using Rhino;
using Rhino.Collections;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Forms;
using Rhino.UI.Internal;
using Eto.Forms;
using Eto.Drawing;
using System.Linq;
using System;

namespace Commands.Commands.MoveUvn
{
  public class MoveUvnCommand : Rhino.Commands.Command
  {
    public MoveUvnCommand()
    {
      // Rhino creates the command object, so the static Instance is set here, letting the panel
      // and other code reach it.
      Instance = this;
      // PerDoc registration gives each open document its own panel instance.
      Panels.RegisterPanel(PlugIn, typeof(MoveUvnPanel), Rhino.UI.Localization.LocalizeString("Move UVN", 1555), null, Rhino.Resources.ResourceIds.Tabs_TabMoveUVNSvg, PanelType.PerDoc);
    }
    ///<summary>The only instance of the MoveUVNCommand command.</summary>
    public static MoveUvnCommand Instance { get; private set; }

    public MoveUvnPanel Panel { get; set; }

    /// <summary>
    /// Grips being edited. The only reader is ReplaceOwnerSurfaces, which consumes the list and
    /// clears it.
    /// </summary>
    TransformObjectList m_oblist;
    public TransformObjectList ObjList
    {
      set { m_oblist = value; }
    }

    ///<returns>The command name as it appears on the Rhino command line.</returns>
    public override string EnglishName => LOC.COMMANDNAME("MoveUVN");

    void ReplaceOwnerSurfaces(RhinoDoc doc)
    {
      if (null == doc || null == m_oblist)
        return;

      // Only owners of the listed geometry types are updated. Other owners in the list are
      // skipped, but the list is still cleared afterwards.
      foreach (RhinoObject rootObj in m_oblist.GripOwnerArray())
      {
        if (rootObj.ObjectType == ObjectType.Brep ||
            rootObj.ObjectType == ObjectType.Surface ||
            rootObj.ObjectType == ObjectType.Mesh ||
            rootObj.ObjectType == ObjectType.Curve ||
            rootObj.ObjectType == ObjectType.MorphControl ||
            rootObj.ObjectType == ObjectType.SubD)
        {
          // Rebuilds the owner from its edited grips. The true argument asks Rhino to delete the
          // original object.
          doc.Objects.GripUpdate(rootObj, true);
        }
      }
      // Clearing means a second call does nothing until ObjList is assigned again.
      m_oblist.Clear();
    }

    /// <summary>
    /// RhinoCommon command option based, non UI Dialog entry point for command
    /// Here to satisfy scripts and users setting visibility from the command line
    /// </summary>
    /// <param name="bVisible">Current visibility state</param>
    /// <returns></returns>
    protected Rhino.Commands.Result RunCommandLine(bool bVisible)
    {
      Rhino.Commands.Result rc;
      string vis = bVisible ? Rhino.UI.Localization.LocalizeString("visible", 179) : Rhino.UI.Localization.LocalizeString("hidden", 180);
      // The prompt reports the current state, for example "MoveUVN window is hidden. New value".
      string state = string.Format(Rhino.UI.Localization.LocalizeString("{0} window is {1}. New value", 178), Rhino.UI.Localization.LocalizeCommandName(EnglishName), vis);

      // Dialogs can only be instantiated in the main thread
      GetOption go = new GetOption();
      go.SetCommandPrompt(state);
      int nShowId = go.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Show", 666));
      int nHideId = go.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Hide", 669));
      int nToggleId = go.AddOption(Rhino.UI.Localization.LocalizeCommandOptionName("Toggle", 670));
      go.Get();

      // Cancel or any other non-success result from the prompt is passed straight back as the
      // command result.
      if (go.CommandResult() != Rhino.Commands.Result.Success)
        return go.CommandResult();

      CommandLineOption clo = go.Option();
      if (clo.Index == nShowId)
      {
        // UI Dialog should be instantiated in the main thread
        Panels.OpenPanel(MoveUvnPanel.PanelId);
      }
      else if (clo.Index == nHideId)
      {
        Panels.ClosePanel(MoveUvnPanel.PanelId);
      }
      else if (clo.Index == nToggleId)
      {
        // UI Dialog should be instantiated in the main thread
        if (bVisible)
          Panels.ClosePanel(MoveUvnPanel.PanelId);
        else
          Panels.OpenPanel(MoveUvnPanel.PanelId);
      }
      else
      {
        // Reached only if the picked index matches none of the three options added above.
        rc = Rhino.Commands.Result.Failure;
        return rc;
      }
      return Rhino.Commands.Result.Success;
    }

    protected override Rhino.Commands.Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Leaving the dialog up when we run the command means that the dialog won't be able
      // to control the grip objects it's moving
      bool bIsVisible = Panels.IsPanelVisible(MoveUvnPanel.PanelId, true);
      // Interactive runs never prompt. If grips are pending and the panel is visible, the run
      // commits them; otherwise it opens the panel.
      if (mode == RunMode.Interactive)
      {
        if (null != m_oblist && bIsVisible)
        {
          ReplaceOwnerSurfaces(doc);
        }
        else
          Panels.OpenPanel(MoveUvnPanel.PanelId);
        return Rhino.Commands.Result.Success;
      }
      
      // Scripted runs use the Show, Hide and Toggle prompt, so macros can control the panel.
      return RunCommandLine(bIsVisible);
    }
  }


  [System.Runtime.InteropServices.Guid("A4210A3D-B39C-4D63-80D9-61D1F45E7CD2")]
  public class MoveUvnPanel : Rhino.UI.Controls.RhinoPanelScrollable, Rhino.UI.IHelp
  {
    readonly Slider m_u_slider;
    readonly Slider m_v_slider;
    readonly Slider m_n_slider;
    readonly Slider m_u_smooth_slider;
    readonly Slider m_v_smooth_slider;
    readonly Rhino.UI.Controls.NumericUpDownByOrderOfMagnitude m_scale_edit;

    /// <summary>
    /// Reads the Guid attribute on this class, so the panel id stays fixed.
    /// </summary>
    public static Guid PanelId => typeof(MoveUvnPanel).GUID;

    private MoveUvnViewModel Vm { get; }

    public MoveUvnPanel(RhinoDoc doc) : base()
    {
      // Fetches the document's shared view model, creating it on first use. Later panels for the
      // same document reuse it.
      var vm = doc?.RuntimeData.GetValue(typeof(MoveUvnViewModel), rhinoDoc => new MoveUvnViewModel(rhinoDoc)) as MoveUvnViewModel;
      Vm = vm;
      DataContext = vm;

      var uvn_layout = new TableLayout { Spacing = Rhino.UI.Controls.RhinoLayout.Spacing(Rhino.UI.Controls.RhinoLayout.SpacingType.Tiny) };
      uvn_layout.Rows.Add(NewUvnTableRow(Rhino.UI.Localization.LocalizeString("U", 1075), MoveUvnViewModel.EMoveDir.MdWest, MoveUvnViewModel.EMoveDir.MdEast, out m_u_slider));
      uvn_layout.Rows.Add(NewUvnTableRow(Rhino.UI.Localization.LocalizeString("V", 1076), MoveUvnViewModel.EMoveDir.MdSouth, MoveUvnViewModel.EMoveDir.MdNorth, out m_v_slider));
      uvn_layout.Rows.Add(NewUvnTableRow(Rhino.UI.Localization.LocalizeString("N", 1077), MoveUvnViewModel.EMoveDir.MdDown, MoveUvnViewModel.EMoveDir.MdUp, out m_n_slider));

      // The scale box and the view model stay in sync both ways. Losing focus writes the typed
      // value into the view model, and SliderScale change notifications are written back through
      // OnVmPropertyChanged.
      m_scale_edit = Rhino.UI.Controls.RhinoLayout.NewNumericUpDownByOrderOfMagnitude(vm.SliderScale, true);
      m_scale_edit.LostFocus += (sender, args) =>
      {
        if (Vm != null)
        {
          Vm.SliderScale = m_scale_edit.Value;
        }
      };
      vm.PropertyChanged += OnVmPropertyChanged;

      var scale_layout = Rhino.UI.Controls.RhinoLayout.LabelTableLayout(Rhino.UI.Localization.LocalizeString("Scale:", 1078), m_scale_edit, false);

      var scale_button_layout = new Rhino.UI.Controls.RhinoButtonStackLayout(Orientation.Horizontal, Rhino.UI.Controls.RhinoLayout.SpacingType.Tiny)
      {
        Padding = Rhino.UI.Controls.RhinoLayout.Padding(Rhino.UI.Controls.RhinoLayout.PaddingType.Tiny),
        Spacing = Rhino.UI.Controls.RhinoLayout.Spacing(Rhino.UI.Controls.RhinoLayout.SpacingType.Tiny).Width
      };
      // Preset buttons set SliderScale directly. The change notification then refreshes the scale
      // box.
      scale_button_layout.Items.Add(NewNumberButton("100", 100.0));
      scale_button_layout.Items.Add(NewNumberButton("10", 10.0));
      scale_button_layout.Items.Add(NewNumberButton("1", 1.0));
      scale_button_layout.Items.Add(NewNumberButton(".1", .1));
      scale_button_layout.Items.Add(NewNumberButton(".01", .01));
      scale_button_layout.Items.Add(NewNumberButton(".001", .001));
      scale_button_layout.Items.Add(null);

      var mode_layout = new RadioButtonList
      {
        Orientation = Orientation.Vertical,
        Spacing = Rhino.UI.Controls.RhinoLayout.Spacing(Rhino.UI.Controls.RhinoLayout.SpacingType.Tiny),
        Items =
        {
          Rhino.UI.Localization.LocalizeString("Along tangent", 1079),
          Rhino.UI.Localization.LocalizeString("Along control polygon", 1080),
          Rhino.UI.Localization.LocalizeString("Along extensions", 1081),
        }
      };
      // The radio list index is bound to MoveMode, so item order here must match the values the
      // view model expects.
      mode_layout.SelectedIndexBinding.BindDataContext((MoveUvnViewModel m) => m.MoveMode);

      var u_mirror_checkbox = new CheckBox { Text = Rhino.UI.Localization.LocalizeString("U Symmetry", 1082) };
      u_mirror_checkbox.CheckedBinding.BindDataContext((MoveUvnViewModel m) => m.USymmetry);
      var v_mirror_checkbox = new CheckBox { Text = Rhino.UI.Localization.LocalizeString("V Symmetry", 1083) };
      v_mirror_checkbox.CheckedBinding.BindDataContext((MoveUvnViewModel m) => m.VSymmetry);

      var split_mode_layout = new Rhino.UI.Controls.RhinoIndentedTableLayout(Rhino.UI.Controls.RhinoLayout.SpacingType.Tiny)
      {
        Rows =
        {
          mode_layout,
          u_mirror_checkbox,
          v_mirror_checkbox
        }
      };

      m_u_smooth_slider = NewSmoothingSlider();
      m_v_smooth_slider = NewSmoothingSlider();


      var smooth_layout = new Rhino.UI.Controls.RhinoIndentedTableLayout(Rhino.UI.Controls.RhinoLayout.SpacingType.Tiny)
      {
        Rows =
        {
          Rhino.UI.Controls.RhinoLayout.LabelRow(Rhino.UI.Localization.LocalizeString("U", 1086), m_u_smooth_slider, true),
          Rhino.UI.Controls.RhinoLayout.LabelRow(Rhino.UI.Localization.LocalizeString("V", 1087), m_v_smooth_slider, true)
        }
      };

      Content = new Rhino.UI.Controls.RhinoPanelTableLayout()
      {
        Padding = Rhino.UI.Controls.RhinoLayout.Padding(Rhino.UI.Controls.RhinoLayout.PaddingType.Small),
        Rows =
        {
          uvn_layout,
          scale_layout,
          scale_button_layout,
          Rhino.UI.Controls.RhinoLayout.NewLabelSeparator(Rhino.UI.Localization.LocalizeString("UV Move mode:", 1084)),
          split_mode_layout,
          Rhino.UI.Controls.RhinoLayout.NewLabelSeparator(Rhino.UI.Localization.LocalizeString("Smoothing:", 1085)),
          smooth_layout,
          null
        }
      };

      Content.KeyDown += (sender, e) => OnKeyChange(true, e);
      Content.KeyUp += (sender, e) => OnKeyChange(false, e);

      // The padding is applied only after the control has loaded.
      LoadComplete += (sender, e) => Padding = 4;
    }

    protected override void Dispose(bool disposing)
    {
      // The view model lives as long as the document, so the handler is detached here. Otherwise
      // it would keep calling into this disposed panel.
      if (disposing && Vm != null)
      {
        Vm.PropertyChanged -= OnVmPropertyChanged;
      }

      base.Dispose(disposing);
    }

    void OnVmPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
    {
      // Only SliderScale changes are forwarded to the scale box. Other properties reach the UI
      // through data-context bindings.
      if (e.PropertyName.Equals("SliderScale", StringComparison.Ordinal))
      {
        m_scale_edit.SetBaseValue(Vm.SliderScale);
      }
    }

    TableRow NewUvnTableRow(string labelText, MoveUvnViewModel.EMoveDir leftDir, MoveUvnViewModel.EMoveDir rightDir, out Slider slider)
    {
      // Each row holds a label, a negative-direction button, a positive-direction button and the
      // axis slider, in that order.
      return new TableRow(
        Rhino.UI.Controls.RhinoLayout.NewLabel(labelText),
        NewDirectionButton("<", leftDir),
        NewDirectionButton(">", rightDir),
        slider = NewUvnSlider()
      );
    }

    Button NewDirectionButton(string text, MoveUvnViewModel.EMoveDir dir)
    {
      var result = new Button
      {
        Text = text,
        Size = new Size(20, 15)
      };
      result.Click += (sender, e) => OnClickDir(dir);
      return result;
    }

    Slider NewUvnSlider()
    {
      // The range is -64 to 64 around a rest position of 0. Dragging U to 32 calls
      // MoveSelectedGripsRelative(32, 0, 0) with the current V and N values.
      var result = new Slider()
      {
        TickFrequency = 16,
        MinValue = -64,
        MaxValue = 64
      };
      result.MouseUp += (sender, e) => OnMouseUp(sender as Slider);
      result.ValueChanged += (sender, e) => OnMoveSliderPosition(sender as Slider);
      return result;
    }

    Button NewNumberButton(string text, double scale)
    {
      var result = new Button
      {
        Text = text,
        Width = 35,
        Height = 20
      };
      result.Click += (sender, e) => QuickSetScale(scale);
      return result;
    }

    /// <summary>
    /// Smoothing sliders run from 0 to 100. Their value is passed to SmoothSelectedGrips as the
    /// amount.
    /// </summary>
    Slider NewSmoothingSlider()
    {
      var result = new Slider
      {
        TickFrequency = 10,
        MinValue = 0,
        MaxValue = 100
      };
      result.MouseUp += (sender, e) => OnMouseUp(result);
      result.ValueChanged += (sender, e) => OnMoveSliderPosition(result);
      return result;
    }

    void QuickSetScale(double value)
    {
      Vm.SliderScale = value;
    }

    void OnKeyChange(bool bDown, KeyEventArgs args)
    {
      if (bDown)
      {
        // Ctrl+Z and Ctrl+Y run Undo and Redo and return early. These keys do not update the
        // tracked modifier state.
        if (args.IsKeyDown(Keys.Z, Keys.Control))
        {
          RhinoApp.RunScript("_undo", false);
          return;
        }
        if (args.IsKeyDown(Keys.Y, Keys.Control))
        {
          RhinoApp.RunScript("_redo", false);
          return;
        }

        // The Shift and Control state is copied to the view model on both key down and key up, so
        // the view model always sees the current modifiers.
        Vm.ShiftKey = args.IsKeyDown(Keys.None, Keys.Shift);
        Vm.ControlKey = args.IsKeyDown(Keys.None, Keys.Control);
      }
      else
      {
        Vm.ShiftKey = args.IsKeyDown(Keys.None, Keys.Shift);
        Vm.ControlKey = args.IsKeyDown(Keys.None, Keys.Control);
      }
    }

    void OnMouseUp(Slider slider)
    {
      // Releasing a slider commits the edit, stops drawing and snaps the slider back to 0, so the
      // next drag starts from rest.
      Vm.ReplaceOwnerSurfaces();
      Vm.EnableDraw(false);
      slider.Value = 0;
      slider.Invalidate();
    }

    void OnMoveSliderPosition(Slider slider)
    {
      // Resetting to 0 in OnMouseUp also raises ValueChanged. This early return keeps that reset
      // from triggering another move or smooth.
      if (slider.Value == 0)
      {
        return;
      }

      if (m_u_smooth_slider == slider)
      {
        // Direction index 0 is used for U smoothing and 1 for V.
        Vm.SmoothSelectedGrips(0, m_u_smooth_slider.Value);
      }
      else if (m_v_smooth_slider == slider)
      {
        Vm.SmoothSelectedGrips(1, m_v_smooth_slider.Value);
      }
      else
      {
        // Any other slider is one of the three axis sliders. All three current values are sent
        // together, so the two axes not being dragged pass 0.
        Vm.MoveSelectedGripsRelative(m_u_slider.Value, m_v_slider.Value, m_n_slider.Value);
      }
    }

    void OnClickDir(MoveUvnViewModel.EMoveDir dir)
    {
      Vm.MoveSelectedGrips(dir);
    }


    #region Interfaces

    /// <summary>
    /// Help page path for this panel, given relative to the help root.
    /// </summary>
    public string HelpUrl => "commands/moveuvn.htm";

    #endregion
  }
}
