using System;
using System.Linq;
using Rhino;
using Rhino.Runtime;
using Rhino.UI;

namespace Commands.UI.AnnotationStyles
{
  /// <summary>
  /// The Annotation Styles page of Document Properties: the list of the document's styles with
  /// New, Match, Import, Edit, Delete and Purge. Edit opens the style in a child page
  /// (StyleOptionsDialogPage); changes reach the document on Apply (at once on Mac).
  /// </summary>
  class StylesOptionsDialogPage : BaseOptionsDialogPage
  {
    public StylesOptionsDialogPage(RhinoDoc doc)
      : base("Annotation Styles")
    {
      StylesViewModel = new StylesViewModel(doc.RuntimeSerialNumber);
      DataContext = StylesViewModel;
      StylesViewModel.EditPage += (sender, args) => EditStyle(sender as StyleViewModel);
    }

    public StylesViewModel StylesViewModel { get; }

    protected override Eto.Forms.Panel NewEtoPanel()
    {
      return HostUtils.RunningOnOSX
        ? new MacMainPanel(StylesViewModel)
        : (Eto.Forms.Panel)new WindowsMainPanel(StylesViewModel);
    }

    /// <summary>The child page showing a style, made the first time the style is edited.</summary>
    public StyleOptionsDialogPage EditStyle(StyleViewModel style)
    {
      if (style == null)
        return null;
      var page = Children.OfType<StyleOptionsDialogPage>().FirstOrDefault(p => p.Style == style);
      if (page == null)
      {
        page = new StyleOptionsDialogPage(this, style);
        Children.Add(page);
      }
      return page;
    }

    public override bool OnActivate(bool active)
    {
      // The Mac panel follows the table while it is loaded; the Windows list follows it while the
      // page is active.
      if (!(EtoPanel is MacMainPanel))
      {
        RhinoDoc.DimensionStyleTableEvent -= StylesViewModel.OnDimensionStyleTableEvent;
        if (active)
          RhinoDoc.DimensionStyleTableEvent += StylesViewModel.OnDimensionStyleTableEvent;
      }
      StylesViewModel.OnActivate(active);
      return true;
    }

    public override bool OnApply()
    {
      StylesViewModel.OnApply();
      return true;
    }

    public override void OnCancel()
    {
      // Edits not applied are dropped: the list is read from the table again next time.
      StylesViewModel.MarkDirty();
      Children.Clear();
    }
  }

  /// <summary>
  /// Child page of the Annotation Styles page showing the settings of one style.
  /// </summary>
  class StyleOptionsDialogPage : BaseOptionsDialogPage
  {
    /// <summary>Asks whether the page behind the handle is an annotation style page (the list or one style): 1 if so, else 0.</summary>
    internal delegate int IsAnnotationStylePageDelegate(IntPtr pageHandle);

    /// <summary>Kept in a static field so the delegate handed to native code stays reachable.</summary>
    internal static IsAnnotationStylePageDelegate g_is_annotation_style_page = IsAnnotationStylePage;

    [MonoPInvokeCallback(typeof(IsAnnotationStylePageDelegate))]
    static int IsAnnotationStylePage(IntPtr pageHandle)
    {
      if (pageHandle == IntPtr.Zero)
        return 0;
      var page = System.Runtime.InteropServices.GCHandle.FromIntPtr(pageHandle).Target;
      return page is StylesOptionsDialogPage || page is StyleOptionsDialogPage ? 1 : 0;
    }

    readonly StylesOptionsDialogPage m_parent;

    public StyleOptionsDialogPage(StylesOptionsDialogPage parent, StyleViewModel style)
      : base(style.Name)
    {
      m_parent = parent;
      Style = style;
      DataContext = parent.StylesViewModel;
    }

    public StyleViewModel Style { get; }

    public override string LocalPageTitle => Style.Name;

    protected override Eto.Forms.Panel NewEtoPanel()
    {
      return new WindowsStylePanel(m_parent, m_parent.StylesViewModel, Style);
    }

    /// <summary>The styles are written by the parent page's Apply.</summary>
    public override bool OnApply() => true;
  }
}
