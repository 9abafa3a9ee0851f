/*
 * Hosts an Eto panel as a Rhino options dialog page, with subclasses supplying the panel and a
 * view model. The panel is built on first access and reused; the view model receives the parent
 * window and native handle and runs scripted commands.
 */
using System;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.PlugIns;
using Rhino.UI;
using Rhino.UI.ObjectPropertiesPanel;
using Rhino.UI.Runtime;

namespace Commands.UI.AnnotationStyles
{
  abstract class BaseOptionsDialogPage : Rhino.UI.OptionsDialogPage
  {
    private Eto.Forms.Panel m_panel;
    private BaseViewModel m_data_context;

    protected abstract Eto.Forms.Panel NewEtoPanel();

    protected BaseOptionsDialogPage(string englishPageTitle)
    : base(englishPageTitle)
    {
    }

    Eto.Forms.Panel Panel
    {
      // Creates the panel on first access and caches it; EtoPanel stays null until PageControl has
      // been read.
      get { return m_panel ?? (m_panel = NewEtoPanel()); }
    }

    protected Eto.Forms.Panel EtoPanel
    {
      get { return m_panel; }
    }

    protected BaseViewModel DataContext
    {
      get { return m_data_context; }
      set
      {
        m_data_context = value;
        if (m_data_context is not null)
        {
          // Each non-null assignment fetches this page's document properties window and hands it
          // to the view model.
          m_data_context.EtoParentWindow = PlatformServiceProvider.Service.GetRhinoDocumentPropertiesWindow(this);
        }
      }
    }

    public override string LocalPageTitle
    {
      get { return base.EnglishPageTitle; }
    }

    public sealed override object PageControl
    {
      get { return Panel; }
    }

    public sealed override void OnCreateParent(IntPtr hwndParent)
    {
      // The handle is kept only if DataContext was assigned before this call.
      if (DataContext is not null)
        DataContext.WindowHandle = hwndParent;
    }

    public sealed override void OnHelp()
    {
      RhinoHelp.Show("documentproperties/annotation.htm");
    }

    public sealed override System.Drawing.Image PageImage
    {
      get { return Rhino.Resources.Assets.Rhino.SystemDrawing.Bitmaps.TryGet(Rhino.Resources.ResourceIds.Svg_DimSvg, new System.Drawing.Size(128, 128)); }
    }
    public override Result RunScript(RhinoDoc doc, RunMode mode)
    {
      // Without a view model the command reports failure.
      return DataContext?.RunScript(doc, mode) ?? Result.Failure;
    }

  }

}
