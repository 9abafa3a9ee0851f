// Stand-in for the host's view model of the annotation text test dialog: the text of one text entity.
using Rhino.Geometry;

namespace Rhino.UI.AnnotationsUI
{
  public class AnnotationTestDialogViewModel : ViewModel
  {
    public AnnotationTestDialogViewModel(TextEntity textEntity) { TextEntity = textEntity; }
    public TextEntity TextEntity { get; }
    /// <summary>The entity's plain text, written straight to the entity.</summary>
    public string Text
    {
      get { return TextEntity?.PlainText ?? string.Empty; }
      set { if (TextEntity != null && TextEntity.PlainText != value) { TextEntity.PlainText = value; RaisePropertyChanged(nameof(Text)); } }
    }
  }
}
