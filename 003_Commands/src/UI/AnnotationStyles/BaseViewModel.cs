using System;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI;

namespace Commands.UI.AnnotationStyles
{
  /// <summary>
  /// Base of the view models behind the annotation pages of Document Properties: it knows the
  /// window that shows the page (the owner of the dialogs it opens) and runs the page's script form.
  /// </summary>
  abstract class BaseViewModel : ViewModel
  {
    /// <summary>The Document Properties window showing the page; null when there is none.</summary>
    public Window EtoParentWindow { get; set; }

    /// <summary>The native window the host puts the page in.</summary>
    public IntPtr WindowHandle { get; set; }

    /// <summary>The page's command-line form (-DocumentProperties).</summary>
    public abstract Result RunScript(RhinoDoc doc, RunMode mode);

    /// <summary>Shows an error message over the page's window.</summary>
    protected void ErrorMessage(string message, string caption = null)
    {
      Dialogs.ShowMessage(EtoParentWindow, message, caption ?? Localization.LocalizeString("Annotation Styles", 1112), ShowMessageButton.OK, ShowMessageIcon.Error);
    }
  }
}
