/*
 * Builds the Alerter options page as an Eto panel of four stacked sections: watched commands,
 * elapsed time, sound file and commands to run. Each control binds to a property of
 * AlerterViewModel through the panel's DataContext. The constructor assembles the layout first and
 * then sets DataContext, which creates the view model from the current AlerterCommand.Instance
 * settings. Edits stay in the view model until OnApply calls ApplyChanges to copy them back to the
 * command.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Internal.OptionsPages;
using Command = Rhino.Commands.Command;
using Result = Rhino.Commands.Result;
using RhinoLayout = Rhino.UI.Controls.RhinoLayout;
using TableLayout = Eto.Forms.TableLayout;

namespace Commands.Commands.Alerter
{
  class AlerterPage : Panel, IOptionsPage, IHelp
  {
    /// <summary>
    /// Null until the ViewModel property is first read, which then creates and keeps a single
    /// instance for the page's lifetime.
    /// </summary>
    private AlerterViewModel _viewmodel;

    /// <summary>
    /// The constructor is private, so the factory lambda passed here is the only way a page gets
    /// built, and it hands the host to that constructor.
    /// </summary>
    public static OptionsPageHost NewHost()
    {
      return new OptionsPageHost(OptionsDialogPage.PageType.Section,
        LOC.STR("Alerter"), "Alerter", Rhino.Resources.ResourceIds.Svg_AlerterSvg, false, false,
        host => new AlerterPage(host), null);

    }

    private TableLayout CommandsToWatch()
    {
      var enable = new CheckBox { Text = LOC.STR("Enable command alerting") };
      // This binding resolves against whatever DataContext the panel later receives, so it can be
      // declared before the view model exists.
      enable.CheckedBinding.BindDataContext<AlerterViewModel>(m => m.Enabled);

      var textarea = new TextArea {Size = new Size(232, 222)};
      textarea.TextBinding.BindDataContext<AlerterViewModel>(m => m.CommandList);

      // The checkbox is the first row and the label-plus-text-area block is added beneath it, so
      // the list sits indented under the enable switch.
      var watchlayout = new RhinoTableLayout(RhinoLayout.PaddingType.Indent, RhinoLayout.SpacingType.None)
        {
          Rows =
            {
              enable
            }
        };
      var listlayout = new RhinoTableLayout(RhinoLayout.PaddingType.Indent, RhinoLayout.SpacingType.None)
      {
        Rows =
            {
              new Label {Text = LOC.STR("Commands to watch:")}
            }
      };
      listlayout.Rows.Add(new RhinoTableLayout(RhinoLayout.PaddingType.IndentLeft, RhinoLayout.SpacingType.None)
      {
        Rows =
            {
              textarea
            }
      });
      watchlayout.Rows.Add(listlayout);

      return watchlayout;
    }

    private TableLayout ElapsedTime()
    {
      // Zero decimal places keeps the stepper to whole minutes, matching the integer Time property
      // it is bound to.
      var timestepper = new NumericStepper { DecimalPlaces = 0 };
      timestepper.ValueBinding.BindDataContext<AlerterViewModel>(m => m.Time);

      var time = new RhinoTableLayout(RhinoLayout.PaddingType.Indent, RhinoLayout.SpacingType.None)
        {
          Rows =
          {
              new TableRow(
                new Label { Text = LOC.STR("Elapsed time in minutes:") },
                timestepper,
                null
              )
          }
        };
      return time;
    }

    private TableLayout PlayASound()
    {
      var checkbox = new CheckBox { Text = LOC.STR("Play a sound file") };
      checkbox.CheckedBinding.BindDataContext<AlerterViewModel>(m => m.PlaySound);
      var filename = new TextBox();
      filename.TextBinding.BindDataContext<AlerterViewModel>(m => m.SoundFileName);
      var buttonsound = new Button { Width = 20, Text = "..." };
      // The handler does not touch the text box directly; GetFileName sets SoundFileName, and the
      // text box's binding to that property shows the new path.
      buttonsound.Click += (sender, e) => { ViewModel.GetFileName(); };

      var sound = new RhinoTableLayout(RhinoLayout.PaddingType.Indent, RhinoLayout.SpacingType.None)
        {
          Rows =
          {
            checkbox
          }
        };
      sound.Rows.Add(new RhinoTableLayout(RhinoLayout.PaddingType.IndentLeft, RhinoLayout.SpacingType.None)
      {
        Rows =
            {
              new TableRow(
                  new TableCell(filename, true),
                  buttonsound)
            }
      });


      return sound;
    }

    private TableLayout CommandsToRun()
    {
      var runbox = new TextArea { Size = new Size(232, 102) };
      runbox.TextBinding.BindDataContext<AlerterViewModel>(m => m.RunCommandList);

      var mainruncheckbox = new CheckBox { Text = LOC.STR("Run Rhino commands") };
      mainruncheckbox.CheckedBinding.BindDataContext<AlerterViewModel>(m => m.RunCommands);

      return new RhinoTableLayout(RhinoLayout.PaddingType.Indent, RhinoLayout.SpacingType.None)
      {
        Rows =
          {
            mainruncheckbox,
            new RhinoTableLayout(RhinoLayout.PaddingType.IndentLeft, RhinoLayout.SpacingType.None)
            {
              Rows =
                {
                  new TableLayout {
                    Rows = { runbox }
                  }
                }
            }
          }
      };
    }

    private TableLayout AlerterPageContents()
    {
      // The four sections appear top to bottom in this order.
      return new RhinoTableLayout(RhinoLayout.PaddingType.IndentLeft, RhinoLayout.SpacingType.None)
        {
          Rows =
            {
              CommandsToWatch(),
              ElapsedTime(),
              PlayASound(),
              CommandsToRun()
            }
        };
    }

    private AlerterPage(OptionsPageHost host)
    {
      Host = host;

      // Global
      var generallayout = new RhinoTableLayout(RhinoLayout.PaddingType.Indent, RhinoLayout.SpacingType.None)
      {
        Rows =
          {
            new Label { Text = LOC.STR("General") }
          }
      };
      // The section builders are called here, so every binding exists before DataContext is
      // assigned below.
      generallayout.Rows.Add(AlerterPageContents());

      Content = generallayout;

      // Reading ViewModel here creates it, so its values are the AlerterCommand settings as they
      // stand when the page is built.
      DataContext = ViewModel;
    }

    private OptionsPageHost Host { get; }
    private AlerterViewModel ViewModel =>
  _viewmodel ?? (_viewmodel = new AlerterViewModel());

    public bool OnShowPage()
    {
      return true;
    }

    public bool OnHidePage()
    {
      return true;
    }

    public bool OnApply()
    {
      // The property always returns an instance, so the null check never skips the call; all seven
      // settings are copied back in one step.
      ViewModel?.ApplyChanges();
      return true;
    }

    public void OnCancel()
    {
    }

    public void OnDefaults()
    {
    }

    public string HelpUrl => "Options/alerter.htm";
    /// <summary>
    /// Shows the help topic named by HelpUrl.
    /// </summary>
    public void OnHelp()
    {
      RhinoHelp.Show(HelpUrl);
    }

    /// <summary>
    /// Does nothing beyond reporting success.
    /// </summary>
    public Result RunScript(RhinoDoc doc, RunMode mode)
    {
      return Result.Success;
    }

  }
}
