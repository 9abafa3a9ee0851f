// Stand-in for the host's one-call getters, built on the stand-in getters (typed items).
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;

namespace Rhino.Input
{
  public static class RhinoGet
  {
    static int s_in_get;
    /// <summary>
    /// The doc argument is ignored here and in the two methods below: static counts answer for
    /// every document, whereas RhinoCommon asks about the given one. This count rises only inside
    /// Wrap, so getters that do not go through Wrap, such as GetPolyline or GetPolygon, leave InGet
    /// false while they wait.
    /// </summary>
    public static bool InGet(RhinoDoc doc) { return s_in_get > 0; }
    /// <summary>How many point and object picks are waiting for input now.</summary>
    internal static int s_in_get_point, s_in_get_object;
    public static bool InGetPoint(RhinoDoc doc) { return s_in_get_point > 0; }
    public static bool InGetObject(RhinoDoc doc) { return s_in_get_object > 0; }

    /// <summary>An option name from any text: letters, digits and underscores, starting with a letter.</summary>
    public static string StringToCommandOptionName(string stringToConvert)
    {
      if (string.IsNullOrEmpty(stringToConvert)) return null;
      var chars = stringToConvert.Where(c => char.IsLetterOrDigit(c) || c == '_').ToArray();
      var s = new string(chars);
      while (s.Length > 0 && !char.IsLetter(s[0])) s = s.Substring(1);
      return s.Length == 0 ? null : s;
    }

    static Result Wrap(Func<Result> f)
    {
      s_in_get++;
      try { return f(); }
      finally { s_in_get--; }
    }

    public static Result GetPoint(string prompt, bool acceptNothing, out Point3d point)
    {
      var gp = new GetPoint();
      gp.SetCommandPrompt(prompt);
      gp.AcceptNothing(acceptNothing);
      Point3d p = Point3d.Unset;
      var rc = Wrap(() => { gp.Get(); if (gp.Result() == GetResult.Point) p = gp.Point(); return gp.CommandResult(); });
      point = p;
      return rc;
    }

    public static Result GetOneObject(string prompt, bool acceptNothing, ObjectType filter, out ObjRef objref)
    {
      var go = new GetObject();
      go.SetCommandPrompt(prompt);
      go.AcceptNothing(acceptNothing);
      go.GeometryFilter = filter;
      ObjRef r = null;
      var rc = Wrap(() => { go.Get(); if (go.Result() == GetResult.Object) r = go.Object(0); return go.CommandResult(); });
      objref = r;
      return rc;
    }
    public static Result GetOneObject(string prompt, bool acceptNothing, GetObjectGeometryFilter filter, out ObjRef objref)
    {
      var go = new GetObject();
      go.SetCommandPrompt(prompt);
      go.AcceptNothing(acceptNothing);
      go.SetCustomGeometryFilter(filter);
      ObjRef r = null;
      var rc = Wrap(() => { go.Get(); if (go.Result() == GetResult.Object) r = go.Object(0); return go.CommandResult(); });
      objref = r;
      return rc;
    }
    public static Result GetMultipleObjects(string prompt, bool acceptNothing, ObjectType filter, out ObjRef[] rhObjects)
    {
      var go = new GetObject();
      go.SetCommandPrompt(prompt);
      go.AcceptNothing(acceptNothing);
      go.GeometryFilter = filter;
      ObjRef[] r = null;
      var rc = Wrap(() => { go.GetMultiple(1, 0); if (go.Result() == GetResult.Object) r = go.Objects(); return go.CommandResult(); });
      rhObjects = r;
      return rc;
    }

    public static Result GetNumber(string prompt, bool acceptNothing, ref double outputNumber)
    {
      return GetNumber(prompt, acceptNothing, ref outputNumber, RhinoMath.UnsetValue, RhinoMath.UnsetValue);
    }
    public static Result GetNumber(string prompt, bool acceptNothing, ref double outputNumber, double lowerLimit, double upperLimit)
    {
      var gn = new GetNumber();
      gn.SetCommandPrompt(prompt);
      gn.AcceptNothing(acceptNothing);
      if (RhinoMath.IsValidDouble(outputNumber)) gn.SetDefaultNumber(outputNumber);
      if (RhinoMath.IsValidDouble(lowerLimit)) gn.SetLowerLimit(lowerLimit, false);
      if (RhinoMath.IsValidDouble(upperLimit)) gn.SetUpperLimit(upperLimit, false);
      double v = outputNumber;
      var rc = Wrap(() => { gn.Get(); if (gn.Result() == GetResult.Number) v = gn.Number(); return gn.CommandResult(); });
      outputNumber = v;
      return rc;
    }
    public static Result GetInteger(string prompt, bool acceptNothing, ref int outputNumber)
    {
      return GetInteger(prompt, acceptNothing, ref outputNumber, int.MinValue, int.MaxValue);
    }
    public static Result GetInteger(string prompt, bool acceptNothing, ref int outputNumber, int lowerLimit, int upperLimit)
    {
      var gi = new GetInteger();
      gi.SetCommandPrompt(prompt);
      gi.AcceptNothing(acceptNothing);
      gi.SetDefaultInteger(outputNumber);
      gi.SetLowerLimit(lowerLimit, false);
      gi.SetUpperLimit(upperLimit, false);
      int v = outputNumber;
      var rc = Wrap(() => { gi.Get(); if (gi.Result() == GetResult.Number) v = gi.Number(); return gi.CommandResult(); });
      outputNumber = v;
      return rc;
    }
    public static Result GetString(string prompt, bool acceptNothing, ref string outputString)
    {
      var gs = new GetString();
      gs.SetCommandPrompt(prompt);
      gs.AcceptNothing(acceptNothing);
      if (!string.IsNullOrEmpty(outputString)) gs.SetDefaultString(outputString);
      string v = outputString;
      var rc = Wrap(() => { gs.Get(); if (gs.Result() == GetResult.String) v = gs.StringResult(); return gs.CommandResult(); });
      outputString = v;
      return rc;
    }
    /// <summary>Viewports picked by typing their view names, one an item, until Enter.</summary>
    public static Result GetViewports(string prompt, out Display.RhinoViewport[] viewports)
    {
      viewports = null;
      var doc = RhinoDoc.ActiveDoc;
      var picked = new List<Display.RhinoViewport>();
      var gs = new GetString();
      gs.SetCommandPrompt(prompt);
      gs.AcceptNothing(true);
      var rc = Wrap(() =>
      {
        while (true)
        {
          var r = gs.Get();
          if (r == GetResult.Nothing) return picked.Count > 0 ? Result.Success : Result.Nothing;
          if (r != GetResult.String) return gs.CommandResult();
          var view = doc?.Views.Find(gs.StringResult(), false);
          if (view == null) RhinoApp.WriteLine("Unknown view: {0}", gs.StringResult());
          else if (!picked.Contains(view.ActiveViewport)) picked.Add(view.ActiveViewport);
        }
      });
      if (rc == Result.Success) viewports = picked.ToArray();
      return rc;
    }
    public static Result GetBool(string prompt, bool acceptNothing, string offPrompt, string onPrompt, ref bool boolValue)
    {
      var go = new GetOption();
      go.SetCommandPrompt(prompt);
      go.AcceptNothing(acceptNothing);
      int off = go.AddOption(offPrompt);
      int on = go.AddOption(onPrompt);
      bool v = boolValue;
      var rc = Wrap(() =>
      {
        go.Get();
        if (go.Result() == GetResult.Option) v = go.OptionIndex() == on;
        return go.CommandResult();
      });
      boolValue = v;
      return rc;
    }
    public static Result GetColor(string prompt, bool acceptNothing, ref System.Drawing.Color color)
    {
      var gs = new GetString();
      gs.SetCommandPrompt(prompt);
      gs.AcceptNothing(acceptNothing);
      var c = color;
      var rc = Wrap(() =>
      {
        if (gs.Get() != GetResult.String) return gs.CommandResult();
        var parts = gs.StringResult().Split(',');
        if (parts.Length == 3 && parts.All(x => int.TryParse(x, out _))) { c = System.Drawing.Color.FromArgb(int.Parse(parts[0]), int.Parse(parts[1]), int.Parse(parts[2])); return Result.Success; }
        var named = System.Drawing.Color.FromName(gs.StringResult());
        if (!named.IsKnownColor) return Result.Failure;
        c = named; return Result.Success;
      });
      color = c;
      return rc;
    }

    /// <summary>Center and a corner (or a number for the radius) of a polygon in the active construction plane.</summary>
    /// <summary>Points picked one after another until Enter; the Close option (from the third point) ends on the first.</summary>
    public static Result GetPolyline(out Polyline polyline)
    {
      polyline = null;
      var points = new List<Point3d>();
      var gp = new GetPoint();
      for (; ; )
      {
        gp.ClearCommandOptions();
        gp.SetCommandPrompt(points.Count == 0 ? "Start of polyline" : "Next point of polyline");
        gp.AcceptNothing(points.Count > 0);
        int close = points.Count >= 3 ? gp.AddOption("Close") : -1;
        var res = gp.Get();
        if (res == GetResult.Point) { points.Add(gp.Point()); continue; }
        if (res == GetResult.Option && gp.OptionIndex() == close) { points.Add(points[0]); break; }
        if (res == GetResult.Nothing) break;
        return gp.CommandResult() == Result.Success ? Result.Cancel : gp.CommandResult();
      }
      if (points.Count < 2) return Result.Cancel;
      polyline = new Polyline(points);
      return Result.Success;
    }

    public static Result GetPolygon(bool useActiveLayerLinetype, ref int numberSides, ref bool inscribed, out Polyline polyline)
    {
      polyline = null;
      var plane = RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport.ConstructionPlane();
      var sides = new OptionInteger(numberSides, 3, 10000);
      var mode = new OptionToggle(inscribed, "Circumscribed", "Inscribed");
      var gp = new GetPoint();
      Point3d center = Point3d.Unset;
      for (; ; )
      {
        gp.ClearCommandOptions();
        gp.SetCommandPrompt(mode.CurrentValue ? "Center of inscribed polygon" : "Center of circumscribed polygon");
        gp.AddOptionInteger("NumSides", ref sides);
        gp.AddOptionToggle("Mode", ref mode);
        var r = gp.Get();
        if (r == GetResult.Option) continue;
        if (r != GetResult.Point) return gp.CommandResult();
        center = gp.Point();
        break;
      }
      plane.Origin = center;
      var gc = new GetPoint();
      gc.SetCommandPrompt(mode.CurrentValue ? "Corner of polygon" : "Midpoint of polygon edge");
      gc.SetBasePoint(center, true);
      gc.AcceptNumber(true, false);
      gc.Constrain(plane, false);
      var rc = gc.Get();
      double radius; Vector3d x;
      if (rc == GetResult.Point) { x = gc.Point() - center; radius = x.Length; }
      else if (rc == GetResult.Number) { radius = Math.Abs(gc.Number()); x = plane.XAxis; }
      else return gc.CommandResult();
      if (radius <= RhinoMath.ZeroTolerance) return Result.Failure;
      var circlePlane = new Plane(center, x, Vector3d.CrossProduct(plane.ZAxis, x));
      var circle = new Circle(circlePlane, radius);
      numberSides = sides.CurrentValue;
      inscribed = mode.CurrentValue;
      if (inscribed) polyline = Polyline.CreateInscribedPolygon(circle, numberSides);
      else
      {
        // the picked point is the middle of an edge: rotate by half a side
        var p = circlePlane; p.Rotate(Math.PI / numberSides, p.ZAxis);
        polyline = Polyline.CreateCircumscribedPolygon(new Circle(p, radius), numberSides);
      }
      return Result.Success;
    }

    static Result GetCorners(string firstPrompt, List<(string, OptionInteger)> counts, out Point3d a, out Point3d b)
    {
      a = b = Point3d.Unset;
      var gp = new GetPoint();
      for (; ; )
      {
        gp.ClearCommandOptions();
        gp.SetCommandPrompt(firstPrompt);
        foreach (var c in counts) { var o = c.Item2; gp.AddOptionInteger(c.Item1, ref o); }
        var r = gp.Get();
        if (r == GetResult.Option) continue;
        if (r != GetResult.Point) return gp.CommandResult();
        a = gp.Point();
        break;
      }
      var g2 = new GetPoint();
      g2.SetCommandPrompt("Other corner");
      g2.SetBasePoint(a, true);
      if (g2.Get() != GetResult.Point) return g2.CommandResult();
      b = g2.Point();
      return Result.Success;
    }

    public static Result GetRectangle(string firstPrompt, out Point3d[] corners)
    {
      corners = null;
      var rc = GetCorners(firstPrompt, new List<(string, OptionInteger)>(), out Point3d a, out Point3d b);
      if (rc != Result.Success) return rc;
      corners = RectangleCorners(a, b);
      return corners == null ? Result.Failure : Result.Success;
    }
    public static Result GetRectangle(out Point3d[] corners) { return GetRectangle("First corner of rectangle", out corners); }
    static Point3d[] RectangleCorners(Point3d a, Point3d b)
    {
      var plane = RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport.ConstructionPlane();
      plane.Origin = a;
      plane.ClosestParameter(b, out double u, out double v);
      if (Math.Abs(u) <= RhinoMath.ZeroTolerance || Math.Abs(v) <= RhinoMath.ZeroTolerance) return null;
      return new[] { plane.PointAt(0, 0), plane.PointAt(u, 0), plane.PointAt(u, v), plane.PointAt(0, v) };
    }
    public static Result GetRectangleWithCounts(int minimumCountX, ref int countX, int minimumCountY, ref int countY, out Point3d[] corners)
    {
      corners = null;
      var ox = new OptionInteger(countX, minimumCountX, int.MaxValue);
      var oy = new OptionInteger(countY, minimumCountY, int.MaxValue);
      var rc = GetCorners("First corner of rectangle", new List<(string, OptionInteger)> { ("XNumber", ox), ("YNumber", oy) }, out Point3d a, out Point3d b);
      if (rc != Result.Success) return rc;
      corners = RectangleCorners(a, b);
      if (corners == null) return Result.Failure;
      countX = ox.CurrentValue; countY = oy.CurrentValue;
      return Result.Success;
    }
    /// <summary>The rectangle with counts and a Corners toggle.</summary>
    public static Result GetRectangleWithCounts(int minimumCountX, ref int countX, int minimumCountY, ref int countY, ref bool corners, ref Point3d[] rectangle)
    {
      var ox = new OptionInteger(countX, minimumCountX, int.MaxValue);
      var oy = new OptionInteger(countY, minimumCountY, int.MaxValue);
      var oc = new OptionToggle(corners, "No", "Yes");
      var gp = new GetPoint();
      Point3d a;
      for (; ; )
      {
        gp.ClearCommandOptions();
        gp.SetCommandPrompt("First corner of rectangle");
        gp.AddOptionInteger("XNumber", ref ox);
        gp.AddOptionInteger("YNumber", ref oy);
        gp.AddOptionToggle("Corners", ref oc);
        var r = gp.Get();
        if (r == GetResult.Option) continue;
        if (r != GetResult.Point) return gp.CommandResult();
        a = gp.Point();
        break;
      }
      var g2 = new GetPoint();
      g2.SetCommandPrompt("Other corner");
      g2.SetBasePoint(a, true);
      if (g2.Get() != GetResult.Point) return g2.CommandResult();
      var c = RectangleCorners(a, g2.Point());
      if (c == null) return Result.Failure;
      rectangle = c;
      countX = ox.CurrentValue; countY = oy.CurrentValue; corners = oc.CurrentValue;
      return Result.Success;
    }
    /// <summary>Base rectangle, then a height (a number, or a point above the base); corners as a bounding box's.</summary>
    public static Result GetBoxWithCounts(int minimumCountX, ref int countX, int minimumCountY, ref int countY, int minimumCountZ, ref int countZ, out Point3d[] corners)
    {
      corners = null;
      var ox = new OptionInteger(countX, minimumCountX, int.MaxValue);
      var oy = new OptionInteger(countY, minimumCountY, int.MaxValue);
      var oz = new OptionInteger(countZ, minimumCountZ, int.MaxValue);
      var rc = GetCorners("First corner of base", new List<(string, OptionInteger)> { ("XNumber", ox), ("YNumber", oy), ("ZNumber", oz) }, out Point3d a, out Point3d b);
      if (rc != Result.Success) return rc;
      var bottom = RectangleCorners(a, b);
      if (bottom == null) return Result.Failure;
      var normal = Vector3d.CrossProduct(bottom[1] - bottom[0], bottom[3] - bottom[0]); normal.Unitize();
      var gh = new GetPoint();
      gh.SetCommandPrompt("Height");
      gh.SetBasePoint(bottom[0], true);
      gh.AcceptNumber(true, true);
      gh.AcceptNothing(true);
      var r = gh.Get();
      double height;
      if (r == GetResult.Number) height = gh.Number();
      else if (r == GetResult.Point) height = (gh.Point() - bottom[0]) * normal;
      else if (r == GetResult.Nothing) height = 0;
      else return gh.CommandResult();
      var up = normal * height;
      corners = new[] { bottom[0], bottom[1], bottom[2], bottom[3], bottom[0] + up, bottom[1] + up, bottom[2] + up, bottom[3] + up };
      countX = ox.CurrentValue; countY = oy.CurrentValue; countZ = oz.CurrentValue;
      return Result.Success;
    }
    public static Result GetBox(out Box box)
    {
      box = Box.Unset;
      int x = 1, y = 1, z = 1;
      var rc = GetBoxWithCounts(1, ref x, 1, ref y, 1, ref z, out Point3d[] c);
      if (rc != Result.Success) return rc;
      var plane = new Plane(c[0], c[1] - c[0], c[3] - c[0]);
      box = new Box(plane, c);
      return Result.Success;
    }

    /// <summary>Origin, then a point on the plane's x axis, then a point towards its y axis.</summary>
    public static Result GetPlane(out Plane plane)
    {
      plane = Plane.Unset;
      if (GetPoint("Plane origin", false, out Point3d o) != Result.Success) return Result.Cancel;
      var gx = new GetPoint(); gx.SetCommandPrompt("Point on x axis"); gx.SetBasePoint(o, true);
      gx.AcceptNothing(true);
      var r = gx.Get();
      if (r == GetResult.Nothing) { plane = RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport.ConstructionPlane(); plane.Origin = o; return Result.Success; }
      if (r != GetResult.Point) return gx.CommandResult();
      var gy = new GetPoint(); gy.SetCommandPrompt("Point on y axis"); gy.SetBasePoint(o, true);
      if (gy.Get() != GetResult.Point) return gy.CommandResult();
      plane = new Plane(o, gx.Point() - o, gy.Point() - o);
      return plane.IsValid ? Result.Success : Result.Failure;
    }

    public static Result GetDistance(string prompt, double defaultValue, out double distance)
    {
      var gp = new GetPoint();
      gp.SetCommandPrompt(prompt);
      gp.AcceptNumber(true, true);
      gp.SetDefaultNumber(defaultValue);
      distance = defaultValue;
      var r = gp.Get();
      if (r == GetResult.Number) { distance = gp.Number(); return Result.Success; }
      if (r != GetResult.Point) return gp.CommandResult();
      var first = gp.Point();
      var g2 = new GetPoint(); g2.SetCommandPrompt("Second distance point"); g2.SetBasePoint(first, true);
      if (g2.Get() != GetResult.Point) return g2.CommandResult();
      distance = first.DistanceTo(g2.Point());
      return Result.Success;
    }

    /// <summary>The file name typed at the command line (no file dialog here).</summary>
    public static string GetFileName(GetFileNameMode mode, string defaultName, string title, object parent)
    {
      return GetFileNameScripted(mode, defaultName);
    }
    public static string GetFileNameScripted(GetFileNameMode mode, string defaultName)
    {
      string name = defaultName;
      var rc = GetString("File name", true, ref name);
      return rc == Result.Success && !string.IsNullOrEmpty(name) ? name : null;
    }
  }
}
