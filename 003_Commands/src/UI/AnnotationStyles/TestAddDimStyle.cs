/*
 * Hidden Rhino command that adds a dimension style under a name the style table reports as unused,
 * then makes it current.
 */
namespace Commands.UI.AnnotationStyles;

[Rhino.Commands.CommandStyle(Rhino.Commands.Style.Hidden)]
public class TestAddDimStyle : Rhino.Commands.Command
{
  public override string EnglishName => nameof(TestAddDimStyle);

  protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
  {
    var unusedStyleName = doc.DimStyles.GetUnusedStyleName();
    var index = doc.DimStyles.Add(unusedStyleName);

    // A negative index means no style was added, so nothing is made current.
    if (index < 0)
    {
      return Rhino.Commands.Result.Failure;
    }

    doc.DimStyles.SetCurrent(index, false);

    return Rhino.Commands.Result.Success;
  }
}
