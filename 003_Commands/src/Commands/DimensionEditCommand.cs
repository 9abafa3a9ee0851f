/*
 * Generic base for commands that let the user pick a single annotation of one object type, whose
 * geometry is of one annotation type, and edit it in a modal dialog. Subclasses supply the prompt,
 * dialog title and help path, plus factories for a view model and a panel in two sets. RunCommand
 * always goes through RunCommandV9. That method picks with DimensionGetObject, wraps the picked
 * object in a one-element array and builds the view model from it. It then binds the panel to that
 * model, shows the dialog, redraws and returns the dialog's result.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using Rhino.Input;
using Rhino.UI.ViewModels;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Eto.Drawing;

namespace Commands.Commands
{
  /// <summary>
  /// TObject is the document object type to accept and TGeometry the annotation geometry that
  /// object must carry; both feed the picker's type filter.
  /// </summary>
  public abstract class DimensionEditCommand<TObject, TGeometry> : Command
    where TObject : RhinoObject
    where TGeometry : AnnotationBase
  {
    protected abstract string CommandPrompt { get; }
    protected abstract string DialogTitle { get; }
    protected abstract string HelpLink { get; }

    /// <summary>
    /// The array holds the objects being edited; the run methods here always pass exactly one.
    /// </summary>
    internal abstract AnnotationViewModel AnnotationViewModel(RhinoDoc doc, TObject[] ay);
    internal abstract AnnotationPanel AnnotationPanel { get; }

    internal abstract AnnotationV9ViewModel AnnotationV9ViewModel(RhinoDoc doc, TObject[] ay);
    internal abstract AnnotationV9Panel AnnotationV9Panel { get; }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      return RunCommandV9(doc, mode);
    }

    Result RunCommandV9(RhinoDoc doc, RunMode mode)
    {
      // The picker admits only TObject objects with TGeometry geometry, and the geometry filter
      // limits picks to annotations as well.
      var go = new DimensionGetObject<TObject, TGeometry>();
      go.SetCommandPrompt(CommandPrompt);
      go.GeometryFilter = ObjectType.Annotation;
      // Only a cancel or a picked object is handled; any other outcome, such as Nothing, returns
      // Failure.
      switch (go.Get())
      {
        case GetResult.Cancel:
          return Result.Cancel;
        case GetResult.Object:
          ObjRef objref = go.Object(0);
          if (objref == null)
            return Result.Failure;

          TObject rh_object = objref.Object() as TObject;
          if (null == rh_object)
            return Result.Failure;

          // The picker's filter already requires these types, but each cast is checked again and
          // any mismatch returns Failure instead of failing later in the dialog.
          TGeometry annotation = rh_object.Geometry as TGeometry;
          if (null == annotation)
            return Result.Failure;

          var ay = new TObject[] { rh_object };
          var vm = AnnotationV9ViewModel(doc, ay);
          // The subclasses build a new panel on every read of this property, so it is read once
          // and kept in a local.
          var panel = AnnotationV9Panel;
          panel.SetDataContext(vm);

          var win = new CommandDialog { Title = DialogTitle, Content = panel };

          // Sizing runs after the panel is set as the dialog's content.
          panel.SizeDialogToContent(win);
          win.AbortButton.Text = Localization.LocalizeString("Close", 82);
          win.HelpButtonClick += (sender, args) => RhinoHelp.Show(HelpLink);
          // The view model's text is committed whenever the dialog closes, whichever button closed
          // it.
          win.Closed += (sender, args) => vm.CommitTextString();
          // The dialog result becomes the command result, and the views are redrawn first so the
          // edited annotation shows.
          var rc = win.ShowModal(RhinoEtoApp.MainWindow);
          doc.Views.Redraw();
          return rc;

        default:
          return Result.Failure;
      }
    }

    /// <summary>
    /// Same picking and checks as RunCommandV9, but uses the other view model and panel pair in a
    /// resizable dialog with a fixed minimum size. This variant does not commit the text on close;
    /// instead, a blank text turns the result into Cancel.
    /// </summary>
    Result RunCommandLegacy(RhinoDoc doc, RunMode mode)
    {
      var go = new DimensionGetObject<TObject, TGeometry>();
      go.SetCommandPrompt(CommandPrompt);
      go.GeometryFilter = ObjectType.Annotation;
      switch (go.Get())
      {
        case GetResult.Cancel:
          return Result.Cancel;
        case GetResult.Object:
          ObjRef objref = go.Object(0);
          if (objref == null)
            return Result.Failure;

          TObject rh_object = objref.Object() as TObject;
          if (null == rh_object)
            return Result.Failure;

          TGeometry annotation = rh_object.Geometry as TGeometry;
          if (null == annotation)
            return Result.Failure;

          var ay = new TObject[] { rh_object };
          var vm = AnnotationViewModel(doc, ay);
          var panel = AnnotationPanel;
          panel.SetDataContext(vm);

          var win = new CommandDialog
          {
            Title = DialogTitle,
            MinimumSize = new Size(425,620),
            Resizable = true,
            Content = panel
          };

          win.AbortButton.Text = Localization.LocalizeString("Close", 82);
          win.HelpButtonClick += (sender, args) => RhinoHelp.Show(HelpLink);
          win.Closed += (sender, args) =>
          {
            // Empty or whitespace-only text sets the dialog result to Cancel.
            if (string.IsNullOrWhiteSpace(vm.TextString))
              win.Result = Result.Cancel;
          };

          var rc = win.ShowModal(RhinoEtoApp.MainWindow);
          doc.Views.Redraw();
          return rc;
        default:
          return Result.Failure;
      }
    }
  }
}
