/*
 * Wraps a document-properties page control as an options dialog page. The page control is built
 * lazily by a factory on first PageControl access and then reused, and the host forwards apply,
 * cancel, activate and script calls to it. AddPages chooses which pages to register, with the
 * linetype and hatch pages gated by persistent settings. Until the control exists, apply and
 * activate report true and cancel does nothing.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Rhino;
using Rhino.Commands;
using Rhino.UI;

namespace Commands.UI.DocumentProperties
{
  class DocumentPropertiesHost : OptionsDialogPage
  {
    readonly string m_local_page_title;
    readonly string m_image_resource_string;
    readonly string m_help_url;
    readonly Func<DocumentPropertiesHost, IDocumentPropertiesPage> m_new_page_control;
    protected IDocumentPropertiesPage m_page_control;

    static bool UseEtoPageHelper(string entry)
    {
      // The default is true on macOS or when the major version is above 6.
      var b = Rhino.Runtime.HostUtils.RunningOnOSX || Rhino.RhinoApp.Version.Major > 6;
      var plugin_settings = PersistentSettings.FromPlugInId(RhinoApp.CurrentRhinoId)?.AddChild("DocumentProperties");
      // A stored value under DocumentProperties/Options overrides the default; if either settings
      // node is null, the default is returned.
      return plugin_settings?.AddChild("Options")?.GetBool(entry, b) ?? b;
    }

    static bool UseEtoHatchPage => UseEtoPageHelper(nameof(UseEtoHatchPage));

    static bool UseEtoLinetypePage => UseEtoPageHelper(nameof(UseEtoLinetypePage));

    public static void AddPages(RhinoDoc doc, List<OptionsDialogPage> pages)
    {
      if (UseEtoLinetypePage) pages.Add(LinetypesPanel.NewHost(doc));
      if (UseEtoHatchPage) pages.Add(HatchPanel.NewHost(doc));
      // The section styles page is added unconditionally.
      pages.Add(SectionStylesDocumentPropertiesPanel.NewHost(doc));
    }

    public DocumentPropertiesHost(RhinoDoc doc, string id, string title, string iconResourceId, string helpUrl, Func<DocumentPropertiesHost, IDocumentPropertiesPage> content) : base(id)
    {
      Document = doc;
      m_local_page_title = title;
      m_image_resource_string = iconResourceId;
      m_help_url = helpUrl;
      m_new_page_control = content;
    }

    public RhinoDoc Document { get; }
    public override string LocalPageTitle => m_local_page_title;

    public override Image PageImage
    {
      get
      {
        var size = new Size(128, 128);
        // The name is tried as given, then with a namespace prefix: "x.svg" becomes
        // "Rhino.UI.Resources.svg.x.svg", while "x.png" becomes "Rhino.UI.Resources.x.png".
        var image =
          m_image_resource_string.EndsWith("svg", StringComparison.OrdinalIgnoreCase)
          ? (
            Rhino.Resources.Assets.Rhino.SystemDrawing.Bitmaps.TryGet(m_image_resource_string, size)
            ?? Rhino.Resources.Assets.Rhino.SystemDrawing.Bitmaps.TryGet("Rhino.UI.Resources.svg." + m_image_resource_string, size)
          )
          : (
            Rhino.Resources.Assets.Rhino.SystemDrawing.Bitmaps.TryGet(m_image_resource_string, size)
            ?? Rhino.Resources.Assets.Rhino.SystemDrawing.Bitmaps.TryGet("Rhino.UI.Resources." + m_image_resource_string, size)
          );
        return image ?? CommandsPlugIn.GetImage(m_image_resource_string);
      }
    }

    public override void OnHelp() => RhinoHelp.Show(m_help_url);

    /// <summary>
    /// Caches the result, so the factory runs only once unless it returns null.
    /// </summary>
    public override object PageControl => m_page_control ?? (m_page_control = m_new_page_control(this));

    public override bool OnApply() => m_page_control?.OnApply() ?? true;

    public override void OnCancel() => m_page_control?.OnCancel();

    public override bool OnActivate(bool active) => m_page_control?.OnActivate(active) ?? true;

    public override Rhino.Commands.Result RunScript(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      // Reads PageControl, so a script run creates the control if it does not exist yet.
      return (PageControl as IDocumentPropertiesPage)?.RunScript(doc, mode) ?? Rhino.Commands.Result.Nothing;
    }
  }
}
