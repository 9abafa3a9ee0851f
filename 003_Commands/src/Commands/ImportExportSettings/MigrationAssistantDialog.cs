/*
 * Runs a wizard that lets the user choose where Rhino settings come from (a fresh start, a
 * previous version, a backup or a settings file) and moves through pages that share one view
 * model. The dialog reads its Model from the current page's DataContext, and each page hands that
 * same DataContext to the page it creates. The start page picks the next page from CurrentSource,
 * and the previous-version page leads on to a progress page. Any view-model change refreshes the
 * wizard buttons. Resolve is separate from the wizard flow: it applies the chosen source, trims
 * old backups on success and reports the outcome in a message box.
 */
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Runtime;
using Rhino.UI.Controls;
using Rhino.UI.Internal.TabPanels.Controls;
using Rhino.UI;
using Rhino.Resources.Assets;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.Resources;
using System.Text.Json;
using Fonts = Eto.Drawing.Fonts;

namespace Commands.Commands.ImportExportSettings
{
  internal sealed class MigrationAssistantDialog : WizardDialog
  {
    /// <summary>
    /// Null whenever the current page's DataContext is not a MigrationAssistantViewModel; the
    /// constructor and OnShown dereference it without checking.
    /// </summary>
    public MigrationAssistantViewModel Model => CurrentPage.DataContext as MigrationAssistantViewModel;

    public MigrationAssistantDialog(RhinoDoc doc)
      : base(new StartMigrationPage())
    {
      Model.Doc = doc;

      // Re-evaluating the buttons on every property change is what enables Next, for example once
      // ChosenVersion is set on the previous-version page.
      Model.PropertyChanged += UpdateButtons;

      Resizable = false;
      MinimumSize = Size.Empty;
      Padding = 0;

      if (FindChild<Panel>("frame") is Panel p)
        p.BackgroundColor = Colors.Transparent;

      foreach (var bp in Children.OfType<BasePanel>())
        bp.Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.ThreeXThree);

      // The caption area is collapsed to nothing because the pages draw their own header text.
      if (FindChild<CaptionPanel>() is CaptionPanel captionPanel)
      {
        captionPanel.Size = new Size(0, 0);
        captionPanel.Text.Height = 0;
        captionPanel.Description.Height = 0;
        captionPanel.Padding = 0;
      }
    }

    private void UpdateButtons(object _, System.ComponentModel.PropertyChangedEventArgs __) =>
      base.UpdateButtons();

    /// <summary>
    /// Finishing is never blocked; applying the migration is left to Resolve.
    /// </summary>
    protected override bool FinishWizard() => true;

    /// <summary>
    /// Returns true when there is nothing to migrate (NewRhino) or the backup resolves. On failure,
    /// each error message goes to the debug log and the method returns false.
    /// </summary>
    public static bool Resolve(MigrationAssistantViewModel vm)
    {
      if (vm.CurrentSource == MigrationAssistantViewModel.Source.NewRhino)
        return true;
      if (vm.ResolveBackUp(RunMode.Interactive, out var errors))
      {
        // Backup directories are trimmed only after a successful migration.
        TransferSettingsUtilities.EnsureMaximumBackupDirectoryCount();

        MessageBox.Show(Localization.LocalizeString("Settings migrated successfully. Please restart Rhino for this to take full effect.", 3403));
        return true;
      }

      foreach (var err in errors)
        HostUtils.LogDebugEvent(err.Message);

      MessageBox.Show(Localization.LocalizeString("Settings migration encountered errors", 3416));
      return false;
    }

    protected override void OnShown(System.EventArgs e)
    {
      base.OnShown(e);
      // Each time the dialog is shown, the source is reset to the first option, so Next stays
      // disabled until another source is picked.
      Model.CurrentSource = MigrationAssistantViewModel.Source.NewRhino;
      DefaultButton.Focus();
    }
  }

  #region Initial page

  internal sealed class StartMigrationPage : MigrationWizardPage
  {
    public StartMigrationPage()
      : base(null)
    {
      Header = new Label
      {
        Text = Localization.LocalizeString("Migration Assistant", 3629),
        Font = Fonts.Sans(24, FontStyle.Bold),
        TextAlignment = TextAlignment.Center,
      };
      Paragraph = new Label
      {
        Text = Localization.LocalizeString("You can migrate your Rhino settings from previous versions, backups and settings files.", 3630),
        TextAlignment = TextAlignment.Center,
      };

      ArrowIcon = new ImageView()
      {
        Image = Icons.TryGet(ResourceIds.MigrationArrowSvg, IconSize, HostUtils.RunningInDarkMode),
      };

      HowToTransfer = new Label
      {
        Text = Localization.LocalizeString("What settings do you want to use for your new Rhino install?", 3632),
        TextAlignment = TextAlignment.Center
      };

      Options = new RadioButtonList
      {
        Orientation = Orientation.Vertical,
        Spacing = new Size(4, 4)
      };

      InitLayout();
    }

    private static Size IconSize { get; } = new Size(64, 64);

    private Label Header { get; }
    private Label Paragraph { get; }

    private ImageView RhinoIcon(int version) =>
      new ImageView() { Image = GetImageFromVersion(version) };

    private static string ResourceId(int version) =>
      $"Rhino.UI.Resources.rhino_logo_v{version}.svg";

    /// <summary>
    /// Falls back to the version-0 logo when no logo exists for the version; for example, an
    /// unknown version 99 gets rhino_logo_v0.svg. The result can still be null if that icon is
    /// missing too.
    /// </summary>
    private Image GetImageFromVersion(int version)
    {
      if (Icons.TryGet(ResourceId(version), IconSize, HostUtils.RunningInDarkMode) is Image i)
        return i;
      return Icons.TryGet(ResourceId(0), IconSize, HostUtils.RunningInDarkMode);
    }

    private ImageView ArrowIcon { get; }
    private Label HowToTransfer { get; }
    private RadioButtonList Options { get; }

    private void InitLayout()
    {
      var layout = new DynamicLayout();
      layout.BeginVertical(padding: 12, spacing: new Size(20, 12), xscale: true, yscale: true);
      layout.Add(Header);
      layout.Add(Paragraph);
      // The null cells on both ends act as spacers, which centres the old logo, the arrow and the
      // current-version logo.
      layout.AddSeparateRow(spacing: new Size(20, 0), xscale: true, yscale: true, controls: new[] { null, RhinoIcon(Model.FromVersion), ArrowIcon, RhinoIcon(RhinoApp.Version.Major), null });
      layout.Add(HowToTransfer);
      layout.AddSeparateRow(null, Options, null);
      layout.EndVertical();

      // The radio buttons list the view model's Sources in order, and the selected index is bound
      // to CurrentSourceIndex on the page's DataContext.
      Options.DataStore = Model.Sources.Cast<object>();
      Options.SelectedIndexBinding.BindDataContext<MigrationAssistantViewModel>(v => v.CurrentSourceIndex);

      Content = layout;
    }

    /// <summary>
    /// A null Model, NewRhino or any other value gives false; only the three real migration sources
    /// allow advancing, and HasNextPage mirrors this.
    /// </summary>
    internal override bool CanAdvanceToNextPage() => Model?.CurrentSource switch
    {
      MigrationAssistantViewModel.Source.NewRhino => false,// This should be disabled as it doesn't do anything
      MigrationAssistantViewModel.Source.PreviousVersion => true,
      MigrationAssistantViewModel.Source.Backup => true,
      MigrationAssistantViewModel.Source.RhsFile => true,
      _ => false,
    };

    internal override bool HasNextPage() => CanAdvanceToNextPage();

    /// <summary>
    /// Each next page receives this page as its predecessor and the same DataContext, so every page
    /// edits one view model.
    /// </summary>
    internal override NewWizardPage GetNextPage() => Model.CurrentSource switch
    {
      MigrationAssistantViewModel.Source.NewRhino => null,
      MigrationAssistantViewModel.Source.PreviousVersion => new PreviousVersionSelectPage(this, DataContext),
      MigrationAssistantViewModel.Source.Backup => new BackUpPage(this, DataContext),
      MigrationAssistantViewModel.Source.RhsFile => new RhsFilePage(this, DataContext),
      _ => null,
    };
  }

  #endregion Initial page

  #region Previous version page

  internal sealed class PreviousVersionSelectPage : MigrationWizardPage
  {
    public PreviousVersionSelectPage(MigrationWizardPage previous, object context)
      : base(previous)
    {
      DataContext = context;
      this.InitMultiSelectionLayout(Model.PreviousVersions, CreateChoice, Localization.LocalizeString("Choose a previous version to migrate from", 3633));
    }

    private StackLayout CreateChoice(int version)
    {
      // When no image is available, an empty placeholder is returned so that the choice is skipped
      // rather than shown without a logo.
      if (GetImage(version) is not Image image)
        return new StackLayout();

      var button = new ImageToggleButton()
      {
        Image = image,
        Width = 64,
        Height = 64,
        IncludeBorder = true,
        Cursor = Cursors.Pointer,
        ToolTip = string.Format(Localization.LocalizeString("Upgrade from version {0}", 3634), version),
        Checked = false,
      };

      button.Click += (_, __) => Model.ChosenVersion = version;

      // A button shows as checked only while ChosenVersion equals its own version, so clicking one
      // choice visually unchecks the others.
      button.CheckedBinding.BindDataContext(
        Binding.Property<MigrationAssistantViewModel, int>(vm => vm.ChosenVersion)
        .Convert<bool>(v => v == version)
        .ToBool(true, false, false)
      );

      var label = new Label()
      {
        Text = string.Format(Localization.LocalizeString("Rhino {0}", 3635), version),
        TextAlignment = TextAlignment.Center
      };

      return new StackLayout()
      {
        Orientation = Orientation.Vertical,
        Items = { button, label },
        HorizontalContentAlignment = HorizontalAlignment.Stretch,
        VerticalContentAlignment = VerticalAlignment.Stretch,
        Padding = 4,
        Spacing = 4,
      };
    }

    private Image GetImage(int version)
    {
      var size = new Size(48, 48);
      // For example, version 7 maps to rhino_logo_v7.svg; values of 100 or more get no resource
      // and therefore no image.
      var resourceId = version < 100 ? $"Rhino.UI.Resources.rhino_logo_v{version}.svg" : string.Empty;

      if (string.IsNullOrEmpty(resourceId))
        return null;

      return Icons.TryGet(resourceId, size, HostUtils.RunningInDarkMode);
    }

    /// <summary>
    /// Next is enabled only once a version greater than zero has been chosen.
    /// </summary>
    internal override bool CanAdvanceToNextPage() => Model.ChosenVersion > 0;

    internal override NewWizardPage GetNextPage() => new ProgressPage(this, DataContext);
  }

  #endregion Previous version page
}
