// Stand-in for the host's Options page that creates its page control on first show and hands the
// dialog's Apply, Cancel and Defaults to it.
using System;

namespace Rhino.UI.Internal.OptionsPages
{
  public class OptionsPageHost : OptionsDialogPage
  {
    readonly Func<OptionsPageHost, IOptionsPage> m_create;
    IOptionsPage m_page;

    public OptionsPageHost(OptionsDialogPage.PageType pageType, string localPageTitle, string englishPageTitle, string svgResourceId,
      bool showDefaultsButton, bool showApplyButton, Func<OptionsPageHost, IOptionsPage> createPage, object tag)
      : base(englishPageTitle)
    {
      Type = pageType; m_local_title = localPageTitle; SvgResourceId = svgResourceId;
      m_show_defaults = showDefaultsButton; m_show_apply = showApplyButton; m_create = createPage; Tag = tag;
    }
    readonly string m_local_title;
    readonly bool m_show_defaults, m_show_apply;
    public OptionsDialogPage.PageType Type { get; }
    public string SvgResourceId { get; }
    public object Tag { get; }
    public override string LocalPageTitle => m_local_title ?? EnglishPageTitle;
    public override bool ShowDefaultsButton => m_show_defaults;
    public override bool ShowApplyButton => m_show_apply;
    /// <summary>The page control, created when first asked for.</summary>
    public IOptionsPage Page => m_page ?? (m_page = m_create?.Invoke(this));
    public override object PageControl => Page;
    public override bool OnActivate(bool active) { return Page == null || (active ? Page.OnShowPage() : Page.OnHidePage()); }
    public override bool OnApply() { return Page == null || Page.OnApply(); }
    public override void OnCancel() { Page?.OnCancel(); }
    public override void OnDefaults() { Page?.OnDefaults(); }
    public override Commands.Result RunScript(RhinoDoc doc, Commands.RunMode mode) { return Page?.RunScript(doc, mode) ?? Commands.Result.Nothing; }
  }
}
