// Stand-in for the host's Options and Document Properties pages: the host asks each plug-in for
// its pages and shows a page's control (an Eto control on the headless platform).
using System.Collections.Generic;

namespace Rhino.UI
{
  public abstract class OptionsDialogPage
  {
    protected OptionsDialogPage(string englishPageTitle) { EnglishPageTitle = englishPageTitle; }
    public string EnglishPageTitle { get; }
    public virtual string LocalPageTitle => EnglishPageTitle;
    public abstract object PageControl { get; }
    public virtual System.Drawing.Image PageImage => null;
    public List<OptionsDialogPage> Children { get; } = new List<OptionsDialogPage>();
    public virtual bool ShowDefaultsButton => false;
    public virtual bool ShowApplyButton => false;
    public bool NavigationTextIsBold { get; set; }
    public bool Modified { get; set; }
    public virtual bool OnActivate(bool active) { return true; }
    public virtual bool OnApply() { return true; }
    public virtual void OnCancel() { }
    public virtual void OnDefaults() { }
    public virtual void OnHelp() { }
    /// <summary>Called with the native window the host puts the page in (none in the stand-in host).</summary>
    public virtual void OnCreateParent(System.IntPtr hwndParent) { }
    public virtual Commands.Result RunScript(RhinoDoc doc, Commands.RunMode mode) { return Commands.Result.Success; }
    public uint DocumentRuntimeSerialNumber { get; internal set; }
    /// <summary>Where a page sits in the Options dialog's list.</summary>
    public enum PageType { Section = 0, Page = 1, Child = 2 }
  }
}
