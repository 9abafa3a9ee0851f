/*
 * Finds annotations whose dimension style id matches none of the document's styles and assigns
 * them a style the user picks. The search covers both model objects and objects inside block
 * definitions. The style is chosen from a command-line option list, starting at the current style,
 * and Enter confirms it. Each fixed annotation is listed on the command line. Model objects have
 * their change committed; block-definition objects are changed only in memory and reported as not
 * saved. A count message and a redraw finish the command.
 */
using System;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
  [CommandStyle(Style.ScriptRunner)]
  public class FixAnnotationsWithNoStyleCommand : Command
  {
    #region Overrides of Command

    public override string EnglishName => LOC.COMMANDNAME("FixAnnotationsThatHaveInvalidStyle");

    #endregion

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {

      var getString = new GetString();
      getString.SetCommandPrompt("Assign annotation style to all annotations that don't have a valid one.");
      // Pressing Enter accepts the style currently chosen in the list.
      getString.AcceptNothing(true);


      var index = doc.DimStyles.CurrentIndex;
      // Option values show style names with spaces turned into underscores; only the chosen list
      // position is kept, and it is later passed to FindIndex.
      var styleOpt = getString.AddOptionList("Style", doc.DimStyles.Select(ds => ds.Name.Replace(' ', '_')), index);

      // Each option change updates the index and prompts again; any other input ends the loop, and
      // a non-success command result leaves the command.
      while (true)
      {
        var r = getString.Get();
        if (getString.CommandResult() != Result.Success) { return getString.CommandResult(); }
        if (r == GetResult.Option)
        {
          if (getString.OptionIndex() == styleOpt)
          {
            index = getString.Option().CurrentListOptionIndex;
          }
        }
        else { break; }
      }

      var dimStyle = doc.DimStyles.FindIndex(index);

      // Each object is tagged true when it comes from a block definition. An annotation counts as
      // bad when its style id equals none of the document's style ids. The query is lazy and runs
      // during the foreach loop.
      var badAnnotations = doc.InstanceDefinitions.SelectMany(b => b.GetObjects()).Select(ro => Tuple.Create(true, ro))
        .Concat(doc.Objects.Select(ro => Tuple.Create(false, ro))).Select(ao1 => new { idef = ao1.Item1, RhinoObject= ao1.Item2, AnnotationBase = ao1.Item2.Geometry as AnnotationBase })
        .Where(ao => ao.AnnotationBase != null && doc.DimStyles.Select(ds => ds.Id).All(id => id != ao.AnnotationBase.DimensionStyleId));
      var count = 0;

      RhinoApp.WriteLine();
      RhinoApp.WriteLine($"Assign the following annotations to the style: '{dimStyle.Name}' (id: {dimStyle.Id}):");

      foreach (var ao in badAnnotations)
      {
        count++;
        RhinoApp.WriteLine($"  annotation (id: {ao.RhinoObject.Id})");
        ao.AnnotationBase.DimensionStyleId = dimStyle.Id;

        // Only model objects are committed; block-definition objects take the new style id in
        // memory and get a message instead.
        if (!ao.idef) { ao.RhinoObject.CommitChanges(); }
        else
        {
          RhinoApp.WriteLine($"Could not save annotation (id : {ao.RhinoObject.Id}) because it is in a block definition.  This is a known bug that is being worked on.");
        }
      }

      // Plural suffix: a count of 1 prints "annotation", while 0 or 2 print "annotations".
      var s = count == 1 ? "" : "s";
      RhinoApp.Write($"'{count}' annotation{s} fixed");
      RhinoApp.WriteLine();
      doc.Views.Redraw();
      return Result.Success;
    }
  }
}
