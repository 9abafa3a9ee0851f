/*
 * Rhino plug-in that loads at startup and wires many UI features into the host. It registers named
 * callbacks and native hooks so the host can open dialogs and ask for text fields, registers the
 * analysis and utility panels once, and turns embedded Python scripts into dynamic commands. When
 * Rhino asks, it also supplies object properties, document properties and options pages. Named
 * selection data lives in each document's runtime data as a NamedSelectionsViewModel, is written
 * as a versioned chunk when the document is saved, and is read back when it is opened. The static
 * Instance must be set before any panel is registered, because every registration passes it as the
 * owning plug-in.
 */
using Eto.Serialization.Xaml;
using Rhino.Commands;
using Rhino.Display;
using Rhino.FileIO;
using Rhino.DocObjects;
using Rhino.PlugIns;
using Rhino.Render;
using Rhino.Runtime;
using Rhino.Runtime.InteropWrappers;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.UI.ObjectProperties;
using Rhino.UI.ViewModels;

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;

using Commands.Commands;
using Commands.Commands.Alerter;
using Commands.Commands.Calc;
using Commands.Commands.Calc.Views;
using Commands.Properties;
using Commands.UI;
using Commands.UI.AnnotationStyles;
using Commands.UI.CurvatureColorAnalysis;
using Commands.UI.CurvatureGraphAnalysis;
using Commands.UI.DirectionAnalysis;
using Commands.UI.DraftAngleAnalysis;
using Commands.UI.EdgeAnalysis;
using Commands.UI.EdgeContinuity;
using Commands.UI.EmapAnalysis;
using Commands.UI.EndAnalysis;
using Commands.UI.ThicknessAnalysis;
using Commands.UI.ZebraAnalysis;
using Commands.UI.DocumentProperties;
using Rhino;
using Rhino.UI.Internal;
using Rhino.UI.Internal.OptionsPages;
using Rhino.Resources;
using PackageManager = Commands.Commands.PackageManager;

namespace Commands
{
  /// <summary>
  /// Plug-in object that publishes itself through the static Instance, which RegisterSystemPanels
  /// and OnLoad read instead of this.
  /// </summary>
  public class CommandsPlugIn : PlugIn
  {
    // You can override methods here to change the plug-in behavior on
    // loading and shut down, add options pages to the Rhino _Option command
    // and maintain plug-in wide options in a document.

    public CommandsPlugIn()
    {
      // Set first because RegisterSystemPanels below passes Instance as the owner of every panel;
      // without it those registrations would receive null.
      Instance = this;
      // The panels are registered here and again in OnLoad, and g_system_panels_registered turns
      // the second call into a no-op.
      RegisterSystemPanels();
      // Each callback is stored under its string key so the host can invoke the handler by name,
      // so a key must match exactly what the caller looks up.
      HostUtils.RegisterNamedCallback("ShowLayoutDialog", UI.NewLayoutDialog.ShowLayoutDialog);
      HostUtils.RegisterNamedCallback("ProtocolHandler", ProtocolHandler.HandleProtocolUrl);
      HostUtils.RegisterNamedCallback("SvgClipboard", CopyToClipboardSvgCommand.SvgToClipboard);
      HostUtils.RegisterNamedCallback("ShowPrintDialog", PrintDialogCallback.ShowPrintDialog);
      HostUtils.RegisterNamedCallback("ScriptedPrint", PrintDialogCallback.ScriptedPrint);
      HostUtils.RegisterNamedCallback("RebuildCurveElmo", PythonNameCallbacks.RebuildCurveElmo);
      HostUtils.RegisterNamedCallback("Commands.UI.RebuildCurveDialog", UI.RebuildCurveDialog.ShowDialog);
      HostUtils.RegisterNamedCallback("Commands.UI.OverlapDialog", UI.OverlapDialog.ShowDialog);
      HostUtils.RegisterNamedCallback("GetContinuitySvgString", Commands.Patch.continuities.GetSvgString);
    }

    public static CommandsPlugIn Instance { get; private set; }
    /// <summary>
    /// Forwards straight to PluginManagerHooks, so reads and writes share that one flag and nothing
    /// is stored in this class.
    /// </summary>
    public static bool PackageManagerApplicationRestartRequired
    {
      get
      {
        return Rhino.UI.Internal.OptionsPages.PluginManagerHooks.ApplicationRestartRequired;
      }
      set
      {
        Rhino.UI.Internal.OptionsPages.PluginManagerHooks.ApplicationRestartRequired = value;
      }
    }

    /// <summary>
    /// Keeps RegisterSystemPanels to a single effective run, even though both the constructor and
    /// OnLoad call it.
    /// </summary>
    static bool g_system_panels_registered = false;

    public static Eto.Forms.GridView LtGrid { get; set; }

    /// <summary>
    /// AtStartup makes Rhino load the plug-in when the application starts rather than on first
    /// command use, so the callbacks and hooks are in place early.
    /// </summary>
    public override PlugInLoadTime LoadTime
    {
      get { return PlugInLoadTime.AtStartup; }
    }

    /// <summary>
    /// Looks the icon up in the assembly that holds the Eto icon assets after adding a prefix, so
    /// "foo.ico" is resolved as "Rhino.UI.Resources.foo.ico".
    /// </summary>
    public static Icon GetIcon(string resourceName)
    {
      string newName = "Rhino.UI.Resources." + resourceName;
      var assemblyWhereIconResourceExists = typeof(Rhino.Resources.Assets.Rhino.Eto.Icons).Assembly;
      return Rhino.UI.DrawingUtilities.IconFromResource(newName, assemblyWhereIconResourceExists);
    }

    /// <summary>
    /// Same prefixing and assembly lookup as GetIcon, but it returns an Image.
    /// </summary>
    public static Image GetImage(string resourceName)
    {
      string newName = "Rhino.UI.Resources." + resourceName;
      var assemblyWhereIconResourceExists = typeof(Rhino.Resources.Assets.Rhino.Eto.Icons).Assembly;
      return Rhino.UI.DrawingUtilities.ImageFromResource(newName, assemblyWhereIconResourceExists);
    }


    /// <summary>
    /// Runs the base load first and passes back any non-success code unchanged. After that it
    /// installs the native hooks, registers factories, render content and panels, and starts
    /// package maintenance before reporting Success.
    /// </summary>
    protected override LoadReturnCode OnLoad(ref string errorMessage)
    {
      var rc = base.OnLoad(ref errorMessage);
      if (rc != LoadReturnCode.Success)
        return rc;

      // Hands managed delegates to native code. GetTextFieldHook goes through its static field so
      // that delegate stays reachable for as long as native code may call it.
      CommandsUnsafeNativeMethods.CRhCmnCommandsCallbacks_SetHooks(
        ShowBlockProperties.ShowBlockPropertiesWindow,
        InsertCommand.DropFileOnRhino,
        InsertCommand.GetBlockAttributeValues,
        InsertCommand.SetBlockAttributeValues, GetTextFieldHook, StyleOptionsDialogPage.g_is_annotation_style_page);
      // The call to PackageManager.UpdatePackagesAsync should happen after the hooks.

      PluginManagerHooks.InstallPackageFromFile = PackageManager.InstallPackageFromFile;

      // Hooking up OneView
      foreach (var c in GetCommands())
      {
        // Only the first OneViewCommand found has its saved state restored and its SetEnabled
        // installed, because the loop breaks right after it.
        if (c is OneViewCommand oneView)
        {
          oneView.ApplySavedState();
          OneViewHooks.SetEnabled = oneView.SetEnabled;
          break;
        }
      }

      // Make sure this PlugIn handles Rhino.UI.Controls.FactoryBase
      Rhino.UI.Controls.FactoryBase.Register(this);
      // Lets Rhino discover the render content types defined in this plug-in's assembly.
      RenderContent.RegisterContent(this);

      // Does nothing when the constructor has already registered the panels.
      RegisterSystemPanels();

      // The layouts panel is registered unless a debug setting turns it off.
      if (!Instance.Settings.AddChild("Debug").GetBool("DisableLayoutPanel", defaultValue: false))
        Panels.RegisterPanel(Instance, typeof(Commands.Layouts.LayoutsPanel), Commands.Layouts.LayoutsPanelViewModel.Title, null, ResourceIds.Svg_Layouts16x16Svg);

      // Starts only after the native hooks and InstallPackageFromFile are set, as the comment
      // above requires. The call is not awaited, so CleanUpPackages runs as soon as it returns.
      PackageManager.UpdatePackagesAsync();
      PackageManager.CleanUpPackages();

      // Allow the PackageManager to event on unknown data events
      PackageManager.RegisterUnknownPlugInDataEventHandler();

      return LoadReturnCode.Success;
    }

    /// <summary>
    /// Registers fourteen panels, each with a localized title and an icon. The last two use
    /// PanelType.System and the rest use the default type.
    /// </summary>
    internal static void RegisterSystemPanels()
    {
      if (g_system_panels_registered)
        return;
      Panels.RegisterPanel(Instance, typeof(EdgeContinuityPanel), Localization.LocalizeString("Edge Continuity", 4245), null, ResourceIds.Svg_EdgeContinuitySvg);
      Panels.RegisterPanel(Instance, typeof(CurvatureGraphAnalysisPanel), Localization.LocalizeString("Curvature Graph", 4234), null, ResourceIds.Svg_CurvatureGraphSvg);
      Panels.RegisterPanel(Instance, typeof(CurvatureColorAnalysisPanel), Localization.LocalizeString("Curvature Analysis", 4148), null, ResourceIds.AnalyzeCurvatureAnalysisSvg);
      Panels.RegisterPanel(Instance, typeof(ZebraAnalysisPanel), Localization.LocalizeString("Zebra", 4149), null, ResourceIds.SurfaceAnalysisZebraAnalysisSvg);
      Panels.RegisterPanel(Instance, typeof(DirectionAnalysisPanel), Localization.LocalizeString("Direction Analysis", Instance, 4235), null, ResourceIds.AnalyzeDirectionSvg);
      Panels.RegisterPanel(Instance, typeof(EndAnalysisPanel), Localization.LocalizeString("Show Ends", 4236), null, ResourceIds.Svg_ShowEndsSvg);
      Panels.RegisterPanel(Instance, typeof(EmapAnalysisPanel), Localization.LocalizeString("EMap", 4150), null, ResourceIds.SurfaceAnalysisEnvironmentMapSvg);
      Panels.RegisterPanel(Instance, typeof(DraftAngleAnalysisPanel), Localization.LocalizeString("Draft Angle", 4232), null, ResourceIds.Svg_DraftAngleAnalysisSvg);
      Panels.RegisterPanel(Instance, typeof(EdgeAnalysisPanel), Localization.LocalizeString("Edge Analysis", 4237), null, ResourceIds.AnalyzeShowEdgesSvg);
      Panels.RegisterPanel(Instance, typeof(ThicknessAnalysisPanel), Localization.LocalizeString("Thickness Analysis", 4238), null, ResourceIds.SurfaceAnalysisThicknessAnalysisSvg);
      Panels.RegisterPanel(Instance, typeof(Commands.GlobalEdgeContinuity.GECPanel), Localization.LocalizeString("Global Edge Continuity", 2823), null, ResourceIds.Svg_GlobalEdgeContinuitySvg);
      Panels.RegisterPanel(Instance, typeof(Commands.MacroEditorCommand.MacroEditorPanel), Localization.LocalizeString("Macro Editor", 634), null, ResourceIds.Tabs_TabMacroEditorSvg);
      Panels.RegisterPanel(Instance, typeof(SoftTransformPanel), Localization.LocalizeString("Soft Transform", 2988), null, ResourceIds.Svg_DragSettingsPanelSvg, PanelType.System);
      Panels.RegisterPanel(Instance, typeof(CalculatorPanel), Localization.LocalizeString("Calculator", 4213), null, ResourceIds.UtilitiesCalculatorSvg, PanelType.System);
      // Set only after every RegisterPanel call has returned; if one throws, the next call starts
      // again from the first panel.
      g_system_panels_registered = true;
    }

    /// <summary>
    /// The base creates the compiled commands first. Then every embedded resource ending in .py,
    /// except those ending in .function.py, becomes a dynamic command named after the last dotted
    /// segment before the extension.
    /// </summary>
    protected override void CreateCommands()
    {
      base.CreateCommands();
      try
      {
        var python_files = from name in this.Assembly.GetManifestResourceNames()
                           where name.EndsWith(".py", StringComparison.InvariantCulture) && !name.EndsWith(".function.py", StringComparison.InvariantCulture)
                           select name;

        foreach (var resource_string in python_files)
        {
          // For "Commands.Scripts.Foo.py" (length 23) this gives 23 - 3 - 1 = 19, the last
          // character of "Foo". A resource named just ".py" gives -1 and is skipped.
          var last_char_index = resource_string.Length - ".py".Length - 1;
          if (last_char_index < 0)
            continue;
          // Searches backward from that index for the previous dot, found at 16 in the example, so
          // the name starts at 17. With no dot, LastIndexOf gives -1 and the name starts at 0.
          var name_start = resource_string.LastIndexOf(".", last_char_index, StringComparison.CurrentCultureIgnoreCase) + 1;
          // In the example 23 - 3 - 17 = 3, so Substring yields "Foo".
          var name_length = resource_string.Length - ".py".Length - name_start;
          if (name_length < 0)
            continue;
          var command_name = resource_string.Substring(name_start, name_length);
          // Names starting with "Test" (case-sensitive) become PythonTestCommand and all others
          // PythonCommand; both also receive the full resource name.
          Rhino.Commands.Command command = command_name.StartsWith("Test", StringComparison.InvariantCulture)
            ? new PythonTestCommand(command_name, resource_string)
            : new PythonCommand(command_name, resource_string);
          HostUtils.RegisterDynamicCommand(this, command);
        }
      }
      catch (Exception ex)
      {
        // An exception ends registration of the remaining scripts and is reported, so plug-in
        // loading goes on without them.
        HostUtils.ExceptionReport(ex);
      }
    }

    /// <summary>
    /// Debug page of the Layers page type whose label counts how many times this page has been
    /// updated.
    /// </summary>
    private class TestViewPropertiesPage : TestObjectPropertiesPage
    {
      private int m_update_count;
      public override PropertyPageType PageType
      {
        get { return PropertyPageType.Layers; }
      }
      public override string EnglishPageTitle
      {
        get { return nameof(TestViewPropertiesPage); }
      }
      public override bool ShouldDisplay(ObjectPropertiesPageEventArgs e)
      {
        var test_props = Commands.Developer.TestShowTestPropertiesPanels.Instance;
        // Shown only when the test panels switch is on, and then only for a parallel-projection
        // viewport or when the event carries no viewport.
        if (test_props.Show)
          return e.Viewport?.IsParallelProjection ?? true;
        return false;
      }

      public override void UpdatePage(ObjectPropertiesPageEventArgs e)
      {
        DumpEventArgs(e, "UpdatePage");
        // m_update_count belongs to this page instance and is never reset, so the number keeps
        // rising across updates.
        ContentControl.Label.Text = $"Viewport({e.Viewport?.Name ?? "null"}) - UpdatePage({++m_update_count})";
      }
    }
    /// <summary>
    /// Debug page that builds its panel lazily, logs updates, activations and script runs to the
    /// command line, and lets a button trigger ModifyPage.
    /// </summary>
    private class TestObjectPropertiesPage : ObjectPropertiesPage
    {
      protected class ContentPanel : Eto.Forms.Panel
      {
        public int ModifyCount { get; set; }

        public Eto.Forms.Label Label { get; }

        public ContentPanel(ObjectPropertiesPage page)
        {
          // Must come before UseViewModelUnits below, because ViewModel reads DataContext back
          // with as and would be null otherwise.
          DataContext = new TestViewModel();

          var button = new Eto.Forms.Button() { Text = "Call ModifyPage" };
          button.Click += (sender, args) =>
          {
            // ModifyPage receives OnModifyPage as its callback. Each invocation increments
            // ModifyCount, which UpdatePage resets to zero.
            page.ModifyPage(OnModifyPage);
          };

          Label = new Eto.Forms.Label();

          var units_control = new NumericUpDownWithUnitParsing(true);
          units_control.UseViewModelUnits(ViewModel);

          Content = new RhinoPropertiesPageTableLayout
          {
            Rows =
          {
            button,
            Label,
            units_control,
            null
          }
          };

          // On macOS the panel gets a fixed 600 by 800 size; other platforms keep the layout's own
          // size.
          if (HostUtils.RunningOnOSX)
          {
            Size = new Eto.Drawing.Size(600, 800);
          }
        }


        public TestViewModel ViewModel => DataContext as TestViewModel;

        public class TestViewModel : ViewModel
        {

        }

        private void OnModifyPage(ObjectPropertiesPageEventArgs eventArgs)
        {
          Label.Text = $"OnModifyPage({++ModifyCount}) eventArgs.ObjectCount({eventArgs.ObjectCount})";
        }
      }
      /// <summary>
      /// Static, so one counter numbers the debug lines from this page and from
      /// TestViewPropertiesPage, which inherits it.
      /// </summary>
      protected static int g_debug_print_count;
      protected ContentPanel ContentControl;

      /// <summary>
      /// Creates the ContentPanel on first access and then reuses it. The UpdatePage methods
      /// dereference ContentControl, so they depend on this having run.
      /// </summary>
      public override object PageControl => ContentControl ?? (ContentControl = new ContentPanel(this));


      public override string EnglishPageTitle => "TestObjectPropertiesPage";
      public override Icon PageIcon(Size sizeInPixels)
      {
        return DrawingUtilities.IconFromResource("Rhino.UI.Resources.test-resolution.ico", sizeInPixels, assembly: typeof(Rhino.Resources.Assets.Rhino.Eto.Icons).Assembly);
      }

      public override bool ShouldDisplay(ObjectPropertiesPageEventArgs e)
      {
        return Commands.Developer.TestShowTestPropertiesPanels.Instance.Show;
      }

      public override bool OnActivate(bool active)
      {
        RhinoApp.WriteLine($"{g_debug_print_count++}::TestObjectPropertiesPage::OnActivate({active})");
        return base.OnActivate(active);
      }

      /// <summary>
      /// Logs the event args, then prints each object's Id with a running index, using Guid.Empty
      /// for null entries. It reports Success in every case.
      /// </summary>
      public override Result RunScript(ObjectPropertiesPageEventArgs e)
      {
        DumpEventArgs(e, "RunScript");

        int count = 0;
        foreach (var rh_obj in e.Objects)
        {
          RhinoApp.WriteLine($"{count++}:Object Id:{rh_obj?.Id ?? Guid.Empty}");
        }

        return Rhino.Commands.Result.Success;
      }

      protected void DumpEventArgs(ObjectPropertiesPageEventArgs e, string reason)
      {
        RhinoApp.WriteLine($"{g_debug_print_count++}::{reason}::Document({e.DocRuntimeSerialNumber}:{e.Document}) Selected object count({e.ObjectCount})");
      }

      public override void UpdatePage(ObjectPropertiesPageEventArgs e)
      {
        DumpEventArgs(e, "UpdatePage");
        // Copies the unit and precision settings from the event's document into the view model
        // that the units control was bound to.
        ContentControl.ViewModel.UnitsDistanceDisplayAndPrecisionFromDoc(e.Document);
        // Resets the counter so the label set by OnModifyPage counts only calls made since this
        // update.
        ContentControl.ModifyCount = 0;

        ContentControl.Label.Text = $"ObjectCount = {e.ObjectCount}";
      }

    }

    /// <summary>
    /// Options page titled Advanced whose panel and image are each created on first request and
    /// then cached.
    /// </summary>
    class EditSettingsOptionsDialogPage : OptionsDialogPage
    {
      public EditSettingsOptionsDialogPage() : base(Localization.LocalizeString("Advanced", 26))
      {
        
      }

      private Eto.Forms.Control m_host;
      private System.Drawing.Image m_page_image;
      public override System.Drawing.Image PageImage =>
        m_page_image ??
        (m_page_image = Assets.Rhino.SystemDrawing.Bitmaps.TryGet(ResourceIds.AdvancedSettingsSvg, new System.Drawing.Size(128,128)));

      public override bool OnActivate(bool active)
      {
        // Leaves the activation result to the view model when the host carries an
        // EditOptionsViewModel; otherwise it returns true.
        if (m_host.DataContext is ViewModels.EditOptionsViewModel ctx)
          return ctx.OnActivate(active);
        else
          return true;
      }
      public override object PageControl
      {
        get
        {
          return m_host ?? (m_host = new EditOptionsPanel
          {
            DataContext = new ViewModels.EditOptionsViewModel()
          });
        }
      }
      public override void OnHelp()
      {
        RhinoHelp.Show("Options/Advanced.htm");
      }

    }

    /// <summary>
    /// Pages are appended in a fixed order: styles, then whatever EarthLocationOptionsDialogPage
    /// adds, then user strings, and last the pages from DocumentPropertiesHost.
    /// </summary>
    protected override void DocumentPropertiesDialogPages(RhinoDoc doc, List<OptionsDialogPage> pages)
    {
      pages.Add(new StylesOptionsDialogPage(doc));
      EarthLocationOptionsDialogPage.DocumentPropertiesDialogPages(doc, pages);
      pages.Add(new UserStringsDocumentOptionsPage(doc));

      DocumentPropertiesHost.AddPages(doc, pages);
    }

    /// <summary>
    /// TestObjectPropertiesPage and TestViewPropertiesPage are always added, but their
    /// ShouldDisplay keeps them hidden unless the test panels switch is on.
    /// </summary>
    protected override void ObjectPropertiesPages(ObjectPropertiesPageCollection collection)
    {
      collection.Add(new TestTextEditPropertiesPage());
      collection.Add(new TestObjectPropertiesPage());
      collection.Add(new TestViewPropertiesPage());
      collection.Add(new UserStringLayoutControl());
      collection.Add(new UserStringsObjectPropertiesPage());
    }

    /// <summary>
    /// Adds the Advanced page, lets the license view model append its pages, then adds the alerter
    /// page last.
    /// </summary>
    protected override void OptionsDialogPages(List<OptionsDialogPage> pages)
    {
      pages.Add(new EditSettingsOptionsDialogPage());

      ViewModels.LicenseOptionsViewModel.OptionsDialogPages(pages);

      pages.Add(AlerterPage.NewHost());
    }

    /// <summary>
    /// Native signature of the text field hook: the pointer receives the resulting string, and x, y
    /// give a position in which -1 means none.
    /// </summary>
    internal delegate bool GetTextFieldCallback(IntPtr blockName, int x, int y);
    /// <summary>
    /// Held in a static field so the delegate handed to native code in OnLoad is not
    /// garbage-collected while native code can still call it.
    /// </summary>
    internal static GetTextFieldCallback GetTextFieldHook = OnGetTextFieldHook;
    /// <summary>
    /// MonoPInvokeCallback marks this method as a target that native code may call when running
    /// under Mono.
    /// </summary>
    [MonoPInvokeCallback(typeof(GetTextFieldCallback))]
    protected static bool OnGetTextFieldHook(IntPtr blockName, int x, int y)
    {
      // Writes the string to the native pointer even when it is empty. It returns true only for a
      // non-blank result, so a cancelled dialog reports false.
      var finalString = GetTextField(new Point(x, y));
      StringWrapper.SetStringOnPointer(blockName, finalString);

      return !string.IsNullOrWhiteSpace(finalString);
    }

    protected static string GetTextField(Point location)
    {
      var viewModel = new TextFieldViewModel(RhinoDoc.ActiveDoc, true);
      Eto.Drawing.Point? eto_position = null;
      // The position is used only when both coordinates differ from -1. For example, (-1, 200)
      // leaves eto_position null, and CreateDialog receives null.
      if (location.X != -1 && location.Y != -1)
      {
        eto_position = new Eto.Drawing.Point(location.X, location.Y);
      }

      var dialog = TextFieldPanel.CreateDialog(viewModel, eto_position);
      // Blocks until the modal dialog closes. Only a Success result produces a formatted string;
      // any other result returns an empty one.
      var result = dialog.ShowModal(RhinoEtoApp.MainWindow);
      var finalString = string.Empty;

      if (result == Result.Success)
        finalString = viewModel.CalculateFinalFormatString();
      return finalString;
    }

    /// <summary>
    /// Fetches the document's NamedSelectionsViewModel from runtime data, creating it there if it
    /// is absent, then writes chunk version 1.0 followed by its bytes.
    /// </summary>
    protected override void WriteDocument(RhinoDoc doc, BinaryArchiveWriter archive, FileWriteOptions options)
    {
      // Write the selection sets for this document.

      var namedSelectionsViewModel = doc.RuntimeData.GetValue(
          typeof(ViewModels.NamedSelectionsViewModel),
          (RhinoDoc rhinoDoc) => new ViewModels.NamedSelectionsViewModel(options.RhinoDoc.RuntimeSerialNumber))
        as ViewModels.NamedSelectionsViewModel
                                         ?? new ViewModels.NamedSelectionsViewModel(options.RhinoDoc.RuntimeSerialNumber);
      // When the bytes are null or empty, nothing at all is written, not even the chunk version.
      if (namedSelectionsViewModel?.ArchiveBytes == null || !namedSelectionsViewModel.ArchiveBytes.Any()) return;
      archive.Write3dmChunkVersion(1, 0);
      archive.WriteByteArray(namedSelectionsViewModel.ArchiveBytes);
    }
    /// <summary>
    /// Returns false for geometry-only or selected-objects-only saves, and for documents that never
    /// stored a NamedSelectionsViewModel. ContainsKey is checked first so that the check itself
    /// does not create one.
    /// </summary>
    protected override bool ShouldCallWriteDocument(FileWriteOptions options)
    {
      if (options.WriteGeometryOnly || options.WriteSelectedObjectsOnly) return false;
      var rhinoDoc = options.RhinoDoc;
      if (rhinoDoc is not null && rhinoDoc.RuntimeData.ContainsKey(typeof(ViewModels.NamedSelectionsViewModel)))
      {
        return (rhinoDoc.RuntimeData.GetValue(
            typeof(ViewModels.NamedSelectionsViewModel),
            (RhinoDoc _) => new ViewModels.NamedSelectionsViewModel(rhinoDoc.RuntimeSerialNumber))
          as ViewModels.NamedSelectionsViewModel
                                           ?? new ViewModels.NamedSelectionsViewModel(rhinoDoc.RuntimeSerialNumber))?.ArchiveBytes != null;
      }
      return false;
    }

    /// <summary>
    /// Reads the chunk version and accepts only 1.0; any other version returns without reading the
    /// byte array. The bytes go to the NamedSelectionsViewModel of the document found by runtime
    /// serial number, created in runtime data if needed.
    /// </summary>
    protected override void ReadDocument(RhinoDoc doc, BinaryArchiveReader archive, FileReadOptions options)
    {
      // Read the selection sets for this document.

      archive.Read3dmChunkVersion(out int major, out int minor);
      if (major != 1 || minor != 0) return;
      (Rhino.RhinoDoc.FromRuntimeSerialNumber(doc.RuntimeSerialNumber)?.RuntimeData.GetValue(
          typeof(ViewModels.NamedSelectionsViewModel),
          (RhinoDoc _) => new ViewModels.NamedSelectionsViewModel(doc.RuntimeSerialNumber))
        as ViewModels.NamedSelectionsViewModel
       ?? new ViewModels.NamedSelectionsViewModel(doc.RuntimeSerialNumber)).ArchiveBytes = archive.ReadByteArray();
    }
  }
}
