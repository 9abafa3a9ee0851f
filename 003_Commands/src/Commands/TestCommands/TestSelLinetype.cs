/*
 * Hidden selection command that asks for a linetype name and resolves it to a linetype index, then
 * hands off to the SelCommand base, which tests objects with the SelFilter override. SelFilter
 * reads LinetypeIndex, so RunCommand must set it before calling base.RunCommand. An object matches
 * when its effective linetype, taken from the object or from its layer, equals that index.
 */
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.UI;


namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class TestSelLinetype : SelCommand
  {
    static TestSelLinetype m_instance;

    private string LinetypeName { get; set; }
    private int LinetypeIndex { get; set; }

    public TestSelLinetype()
    {
      m_instance = this;
    }

    ///<summary>The only instance of this command.</summary>
    public static TestSelLinetype Instance => m_instance;

    public override string EnglishName => LOC.COMMANDNAME("TestSelLinetype");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      GetString gs = new GetString();
      gs.SetCommandPrompt("Enter linetype name");
      // GetLiteralString takes the whole typed text, so linetype names containing spaces can be
      // entered.
      gs.GetLiteralString();

      if (gs.CommandResult() != Result.Success)
        return gs.CommandResult();

      LinetypeName = gs.StringResult();
      // "Continuous" matches in any case and maps to index -1, skipping the lookup.
      if (string.Equals(LinetypeName, "Continuous", System.StringComparison.OrdinalIgnoreCase))
      {
        LinetypeIndex = -1;
        return base.RunCommand(doc, mode);
      }


      // Names are compared without regard to case. If nothing matches, the command ends
      // without selecting anything.
      foreach (Linetype lt in doc.Linetypes)
      {
        // Deleted entries are skipped, and the first live linetype whose lowercased name matches
        // wins.
        if (lt != null && !lt.IsDeleted && lt.Name.ToLowerInvariant() == LinetypeName.ToLowerInvariant())
        {
          LinetypeIndex = lt.Index;
          return base.RunCommand(doc, mode);
        }
      }
      return Result.Nothing;
    }

    protected override bool SelFilter(RhinoObject ro)
    {
      if (ro == null)
        return false;

      if (ro.Attributes.GetCustomLinetype() != null) // no custom linetypes.
        return false;
      if (ro.ObjectType == ObjectType.Annotation && (ro.Geometry as AnnotationBase)?.AnnotationType == AnnotationType.Text) // no texts
        return false;

      if (ro.ObjectType != ObjectType.Annotation
          && ro.ObjectType != ObjectType.Curve
          && ro.ObjectType != ObjectType.Brep
          && ro.ObjectType != ObjectType.SubD
          && ro.ObjectType != ObjectType.Hatch
          && ro.ObjectType != ObjectType.Detail
          && ro.ObjectType != ObjectType.Extrusion)
        return false;

      // An object with its own linetype compares that index directly, and the Continuous case
      // relies on its -1 matching here.
      if (ro.Attributes.LinetypeSource == ObjectLinetypeSource.LinetypeFromObject)
        return ro.Attributes?.LinetypeIndex == LinetypeIndex;

      // For layer-sourced linetypes the object's layer is looked up. An out-of-range layer index
      // yields null, which never equals an int, so such an object is rejected.
      if (ro.Attributes.LinetypeSource == ObjectLinetypeSource.LinetypeFromLayer)
        return ro.Document?.Layers?.ElementAtOrDefault(ro.Attributes.LayerIndex)?.LinetypeIndex == LinetypeIndex;

      // Any other linetype source, such as from the parent, never matches.
      return false;
    }

  }
}
