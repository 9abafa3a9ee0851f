/*
 * Drives the text field expression component through its menu-chosen solvers and checks the field
 * text it builds, then checks ordering, filtering and grouping of model content. Most tests make a
 * new active RhinoDoc holding curves with user text under the key fire, and feed a model object
 * query into the component under test. ReferencedCurve sets up that model and wiring and returns
 * the curve id that the expected field strings embed; PickSolver opens the component's context
 * menu and clicks an entry, so the inputs change as they would for a user.
 */
using System.Linq;
using System.Windows.Forms;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Model;
using Rhino.Geometry;
using Xunit;
using static Tests.ComponentDocument;

namespace Tests
{
  /// <summary>
  /// The text field expression component of part 032 (its solvers are the formula presets), and
  /// the Order Content component, placed in a document and solved.
  /// </summary>
  public class IOComponentsUserTextTests
  {
    static readonly object Server = Grasshopper.Instances.ComponentServer;

    /// <summary>
    /// Component ids passed to Place; they stay opaque strings here.
    /// </summary>
    const string TextFieldExpression = "{c7daf500-3ffd-43e9-9562-1f2b4e2596cf}";
    const string EvaluateTextField = "{F28708ED-145F-4269-A75A-E592DC202F61}";
    const string OrderContent = "{91f1eafc-4804-4f9f-96ad-35be27178c36}";
    const string QueryModelObjects = "{5120229F-167B-48A3-A8F9-21111D9FE4C0}";
    const string FilterContent = "{d6cb16a3-a3d9-4506-b5c3-f82e48fd20b9}";
    const string EqualityFilter = "{2ec65d2f-c274-4ea9-a2a3-cb20e77b533f}";
    const string GroupContent = "{709cb378-b1fa-4b92-aff4-8138831b0cdf}";


    /// <summary>
    /// A curve with one user text in a new active model, and the component wired to the objects a
    /// model query gives (the component's first input).
    /// </summary>
    static System.Guid ReferencedCurve(IGH_Component c, double length)
    {
      // The new document is made active before the query is placed, and the curve's id is returned
      // so tests can build the field text they expect.
      var doc = new Rhino.RhinoDoc();
      Rhino.RhinoDoc.ActiveDoc = doc;
      var attributes = new Rhino.DocObjects.ObjectAttributes();
      attributes.SetUserString("fire", "F30");
      var id = doc.Objects.AddCurve(new LineCurve(new Point3d(0, 0, 0), new Point3d(length, 0, 0)), attributes);
      var query = Place(QueryModelObjects, c.OnPingDocument());
      // The query's Objects output, found by name, feeds input 0 of the component under test.
      c.Params.Input[0].AddSource(query.Params.Output[query.Params.IndexOfOutputParam("Objects")]);
      return id;
    }

    /// <summary>Picks a solver from the component's menu, as a user does.</summary>
    static void PickSolver(IGH_Component c, string category, string name)
    {
      // Builds a fresh menu, lets the component append its items, then finds the top-level item
      // whose text is category and its sub-item named name; Single throws when either is missing
      // or repeated, and PerformClick runs the item's click handler.
      var menu = new ContextMenuStrip();
      ((GH_Component)c).AppendAdditionalMenuItems(menu);
      var group = menu.Items.OfType<ToolStripMenuItem>().Single(x => x.Text == category);
      group.DropDownItems.OfType<ToolStripMenuItem>().Single(x => x.Text == name).PerformClick();
    }

    [Fact]
    public void UserTextFieldIsBuiltAndEvaluatesToTheObjectsText()
    {
      var c = Place(TextFieldExpression);
      // A new component takes the object user text solver.
      Assert.Equal(new[] { "Object", "Key" }, c.Params.Input.Select(x => x.Name));
      var id = ReferencedCurve(c, 4);
      Set(c, 1, "fire");
      var evaluate = Place(EvaluateTextField, c.OnPingDocument());
      evaluate.Params.Input[0].AddSource(c.Params.Output[0]);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      Assert.Equal("Object UserText", c.Message);
      // The field text names the object by the id returned from AddCurve and the key, each in
      // quotes; Evaluate Text Field turns it into the stored value F30.
      Assert.Equal($"%<UserText(\"{id}\",\"fire\")>%", Values(c, 0).Single());
      Assert.Equal("F30", Values(evaluate, 0).Single());

      // A key of a single space is rejected as empty, and output 0 stays empty.
      Set(c, 1, " ");
      c.OnPingDocument().NewSolution(false);
      Assert.Contains("Key cannot be empty or null", Messages(c, GH_RuntimeMessageLevel.Error));
      Assert.Empty(Values(c, 0));
    }

    [Fact]
    public void AnotherSolverFromTheMenuTakesItsInputsAndChecksTheObjectType()
    {
      var c = Place(TextFieldExpression);
      // Picking CurveLength replaces the inputs with Curve and Units, so later Set calls by index
      // 0 and 1 reach those.
      PickSolver(c, "Object", "CurveLength");
      Assert.Equal(new[] { "Curve", "Units" }, c.Params.Input.Select(x => x.Name));
      var id = ReferencedCurve(c, 2.5);
      Set(c, 1, new Grasshopper.Rhinoceros.ModelUnitSystem(Grasshopper.Rhinoceros.ModelUnitSystem.Value.Millimeters));
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      // The field names the object and the unit, not the curve's length of 2.5.
      Assert.Equal($"%<CurveLength(\"{id}\",\"Millimeters\")>%", Values(c, 0).Single());

      // No unit system: the field takes the model's units.
      Set(c, 1, new Grasshopper.Rhinoceros.ModelUnitSystem(Grasshopper.Rhinoceros.ModelUnitSystem.Value.None));
      c.OnPingDocument().NewSolution(false);
      Assert.Equal($"%<CurveLength(\"{id}\")>%", Values(c, 0).Single());

      // An object that is not in the model has no id a field could name.
      c.Params.Input[0].RemoveAllSources();
      Set(c, 0, new ModelObject(new ModelObject.Attributes()));
      c.OnPingDocument().NewSolution(false);
      Assert.Contains("is not a referenced instance", Messages(c, GH_RuntimeMessageLevel.Warning));
      Assert.Empty(Values(c, 0));
    }

    [Fact]
    public void AreaFieldTakesAnExtrusion()
    {
      var c = Place(TextFieldExpression);
      PickSolver(c, "Object", "Area");
      var doc = new Rhino.RhinoDoc();
      Rhino.RhinoDoc.ActiveDoc = doc;
      // A capped extrusion of a radius-2 circle, 3 high; the field names only the object's id, so
      // the area itself is not checked.
      var id = doc.Objects.AddExtrusion(Extrusion.Create(new Circle(2).ToNurbsCurve(), 3, true));
      var query = Place(QueryModelObjects, c.OnPingDocument());
      c.Params.Input[0].AddSource(query.Params.Output[query.Params.IndexOfOutputParam("Objects")]);
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      Assert.Equal($"%<Area(\"{id}\")>%", Values(c, 0).Single());
    }

    [Fact]
    public void OrderContentSortsByAKeyAndReportsAnUnknownOne()
    {
      // Three layers built in memory, not in a model; sorting by Name gives Doors, Roof, Walls,
      // and output 1 lists the keys in that same order.
      var layers = new[] { "Walls", "Doors", "Roof" }.Select(p => new ModelLayer(new ModelLayer.Attributes { Path = p })).ToArray();
      var c = Place(OrderContent);
      Set(c, 0, layers);
      Set(c, 1, "Name");
      c.OnPingDocument().NewSolution(false);
      Assert.Equal("", Problems(c));
      Assert.Equal(new[] { "Doors", "Roof", "Walls" }, c.Params.Output[0].VolatileData.AllData(true).Cast<ModelLayer>().Select(x => x.Path.ToString()));
      Assert.Equal(new[] { "Doors", "Roof", "Walls" }, Values(c, 1).Select(x => x.ToString()));

      Set(c, 1, "Weight");
      c.OnPingDocument().NewSolution(false);
      // An unknown key raises an error naming it.
      Assert.Contains("'Weight' is not defined on", Messages(c, GH_RuntimeMessageLevel.Error));
    }

    [Fact]
    public void AWiredUserTextKeyFiltersAndGroupsTheModelObjectsByTheirText()
    {
      var doc = new Rhino.RhinoDoc();
      Rhino.RhinoDoc.ActiveDoc = doc;
      // Two curves with fire set to F30 and F60; ids keeps that order, so ids[1] is the F60 curve.
      var ids = new[] { "F30", "F60" }.Select(v =>
      {
        var attributes = new Rhino.DocObjects.ObjectAttributes();
        attributes.SetUserString("fire", v);
        return doc.Objects.AddCurve(new LineCurve(Point3d.Origin, new Point3d(1, 0, 0)), attributes);
      }).ToArray();
      var query = Place(QueryModelObjects);
      // A standalone string parameter holding fire, added to the document, feeds both the equality
      // filter's input 0 and the group's input 1.
      var key = new Grasshopper.Kernel.Parameters.Param_String();
      key.PersistentData.Append(new GH_String("fire"));
      query.OnPingDocument().AddObject(key, false);
      // The key parameter turns a wired key into the user text expression UserText["fire"].
      var equal = Place(EqualityFilter, query.OnPingDocument());
      equal.Params.Input[0].AddSource(key);
      // Compared against F60, only the second curve passes the filter.
      Set(equal, 1, "F60");
      var filter = Place(FilterContent, query.OnPingDocument());
      Wire(filter, "Content", query, query.Params.IndexOfOutputParam("Objects"));
      Wire(filter, "Filter", equal);
      var group = Place(GroupContent, query.OnPingDocument());
      Wire(group, "Content", query, query.Params.IndexOfOutputParam("Objects"));
      group.Params.Input[1].AddSource(key);
      query.OnPingDocument().NewSolution(false);

      Assert.Equal("", Problems(filter) + Problems(group));
      Assert.Equal(new[] { ids[1] }, filter.Params.Output[0].VolatileData.AllData(true).Cast<ModelObject>().Select(x => x.Id.Value));
      // Group keys are sorted because the order of the groups is not what the test checks.
      Assert.Equal(new[] { "F30", "F60" }, Values(group, 1).Select(x => x.ToString()).OrderBy(x => x));
    }
  }
}
