/*
 * Manages hatch patterns through a loop of command-line options: adding a pattern built from
 * picked geometry, deleting one by name, importing from a file and exporting to a file. To add a
 * pattern, the code projects the chosen points and curves onto a picked tile rectangle and turns
 * them into normalized 2D segments clipped to the tile. The nested PatternBuilder then snaps each
 * segment onto the nearest entry of a precomputed, sorted table of repeatable grid directions.
 * Each snapped segment becomes one hatch line, with its angle, base point, offset and dashes
 * scaled back to millimeters or inches. Delete, import and export share the name and file-path
 * prompt helpers, which accept either typed text or a Browse option.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Commands.Commands
{
  /// <summary>
  /// All state lives in method locals and the constants at the end of the class, so nothing carries
  /// over from one run to the next.
  /// </summary>
  public class HatchPatternCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("HatchPattern");

    /// <summary>
    /// Keeps prompting until the user presses Enter, which ends with Success, or until the getter
    /// stops succeeding, in which case its command result is returned. The four option handlers'
    /// results are not checked, so a cancelled or failed sub-step comes back to this prompt instead
    /// of ending the command.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var option = new GetOption();
      option.SetCommandPrompt(Localization.LocalizeString("Choose hatch pattern option", 2852));
      // A bare Enter produces GetResult.Nothing, the only way to leave the loop with Success.
      option.AcceptNothing(true);

      var add_index = option.AddOption(Localization.LocalizeCommandOptionName("Add", 2862));
      var delete_index = option.AddOption(Localization.LocalizeCommandOptionName("Delete", 2863));
      var import_index = option.AddOption(Localization.LocalizeCommandOptionName("Import", 2864));
      var export_index = option.AddOption(Localization.LocalizeCommandOptionValue("Export", 4259));

      var res = option.Get();

      while (option.CommandResult() == Result.Success)
      {
        switch (res)
        {
          case GetResult.Nothing:
            return Result.Success;

          case GetResult.Option:
            var commandLineOption = option.Option();
            if (commandLineOption != null)
            {
              if (commandLineOption.Index == add_index)
              {
                OptionAdd(doc, mode);
              }
              else if (commandLineOption.Index == delete_index)
              {
                OptionDelete(doc, mode);
              }
              else if (commandLineOption.Index == import_index)
              {
                OptionImport(doc, mode);
              }
              else if (commandLineOption.Index == export_index)
              {
                OptionExport(doc, mode);
              }
              else
              {
                // An option index that matches none of the four added options ends the command
                // with Failure.
                return Result.Failure;
              }
            }
            break;

          default:
            break;
        }

        // Prompts again after each handled option, so several actions can run in one command.
        res = option.Get();
      }

      return option.CommandResult();
    }

    /// <summary>
    /// Builds a line-fill hatch pattern from a picked tile rectangle and picked points and curves,
    /// then adds it or, after confirmation, replaces a pattern of the same name. Tile coordinates
    /// are divided by domain_scale before grid snapping and multiplied back afterwards.
    /// </summary>
    private Result OptionAdd(RhinoDoc doc, RunMode mode)
    {
      // Tol is the length below which polyline segments are dropped, and, multiplied by
      // domain_scale, it is also the polyline tolerance; MaxAngle is in degrees.
      const double Tol = 0.001;
      const double MaxAngle = 6;

      var angle_radians = RhinoMath.ToRadians(MaxAngle);

      // unit_factor converts document lengths into the pattern's millimeters or inches; a document
      // in meters gives 1000.
      var unit_system = GetUnitSystem(doc, out var unit_factor);

      var res = RhinoGet.GetRectangle(Localization.LocalizeString("Pattern tile rectangle", 2853), out Point3d[] pts);
      if (res != Result.Success) return res;

      // Any space other than page space gives a model pattern, which decides the default name and
      // AlwaysModelDistances below.
      var is_model_pattern = doc.ActiveSpace != ActiveSpace.PageSpace;
      // The x axis runs from the first corner to the second and the y axis toward the fourth, so
      // plane parameters measure along the tile edges from the first corner.
      var plane = new Plane(pts[0], pts[1] - pts[0], pts[3] - pts[0]);
      // Side lengths are multiplied by unit_factor, so the rectangle is in pattern units.
      var rect = new Rectangle3d(plane, (pts[1] - pts[0]).Length * unit_factor, (pts[3] - pts[0]).Length * unit_factor);

      var domain_scale = Math.Max(rect.X.Length, rect.X.Length);
      // Normalized tile bounds are 0..domain_u by 0..domain_v; for a 20 by 10 tile, domain_scale
      // is 20, giving 1 and 0.5.
      var domain_u = rect.X.Length / domain_scale;
      var domain_v = rect.Y.Length / domain_scale;
      // Scales about the tile origin, so document-unit geometry reaches the same pattern units as
      // rect without moving that origin.
      var scale_xform = Transform.Scale(plane.Origin, unit_factor);

      // Only point and curve objects can be picked; any non-success result, such as a cancel, ends
      // the Add option.
      res = RhinoGet.GetMultipleObjects(Localization.LocalizeString("Select curves and points that define the pattern", 2854), false, ObjectType.Point | ObjectType.Curve, out var objrefs);
      if (res != Result.Success) return res;

      // Every pick becomes a 3D segment on the tile plane; a point is stored as a zero-length
      // line, whose dash length later comes out as zero.
      var points_and_curves = new List<Line>();
      foreach (var objRef in objrefs)
      {
        var point = objRef.Point();
        if (point != null)
        {
          // Points are only moved onto the plane here; clipping to the tile happens after
          // conversion to 2D.
          var project_pt = plane.ClosestPoint(point.Location);
          points_and_curves.Add(new Line(project_pt, project_pt));
        }
        else
        {
          var curve = objRef.Curve();
          if (curve != null)
          {
            // Projected curves are approximated with a 6 degree angle limit, so arcs and splines
            // become the straight segments hatch lines can represent.
            var planar = Curve.ProjectToPlane(curve, plane);
            var polyline_curve = planar.ToPolyline(Tol * domain_scale, angle_radians, 0, 0);
            if (polyline_curve != null)
            {
              var polyline = polyline_curve.ToPolyline();
              for (int i = 0; i < polyline.SegmentCount; i++)
              {
                var segment = polyline.SegmentAt(i);
                // The Tol check uses document units, because the unit scaling is applied later.
                if (segment.Length < Tol) continue;

                points_and_curves.Add(segment);
              }
            }
          }
        }
      }

      // Without any usable segment there is nothing to build a pattern from.
      if (points_and_curves.Count == 0) return Result.Failure;

      var bounded_lines = new List<PatternBuilder.Line2d>(points_and_curves.Count);
      foreach (var item in points_and_curves)
      {
        // Line is a struct, so transforming this copy leaves the list entry unchanged.
        var point = item;
        point.Transform(scale_xform);
        // Plane parameters are distances along the tile edges from the first corner, now in
        // pattern units because of the scale above.
        plane.ClosestParameter(point.From, out var u0, out var v0);
        plane.ClosestParameter(point.To, out var u1, out var v1);
        // Segments wholly outside the tile clip to null and are skipped; parts that stick out are
        // cut at the tile border.
        var cropped_line = new PatternBuilder.Line2d(new Point2d(u0, v0) / domain_scale, new Point2d(u1, v1) / domain_scale)
          .Clip(new Interval(0, domain_u), new Interval(0, domain_v));

        if (cropped_line != null)
          bounded_lines.Add(cropped_line.Value);
      }

      // The domain here is always the model-sized, expandable kind, whatever is_model_pattern
      // holds, so snapping may enlarge the searched grid.
      var domain = new PatternBuilder.PatternDomain(0, 0, domain_u, domain_v, true, true);
      var hatches = new List<HatchLine>();
      foreach (var line in bounded_lines)
      {
        // Angle, origin, offset and dashes come out in normalized units and are multiplied by
        // domain_scale to return to pattern units.
        var pattern_line = new PatternBuilder.PatternLine(domain, line);
        var hatch_line = new HatchLine
        {
          Angle = pattern_line.Angle,
          BasePoint = new Point2d(pattern_line.Origin.X, pattern_line.Origin.Y) * domain_scale,
          Offset = new Vector2d(-pattern_line.Shift, pattern_line.Offset) * domain_scale
        };
        // Each hatch line gets one dash the length of the stroke, followed by a gap that completes
        // the grid span.
        hatch_line.SetDashes(pattern_line.Dashes.Select(x => x * domain_scale));
        hatches.Add(hatch_line);
      }

      var hatch_name = (is_model_pattern ? "Model" : "Drafting") + " Pattern";

      // Picks the first free numbered default, e.g. "Model Pattern 3" when 1 and 2 already exist.
      int copy_index = 1;
      while (doc.HatchPatterns.FindName($"{hatch_name} {copy_index}") != null) copy_index++;
      hatch_name = $"{hatch_name} {copy_index}";

      // The numbered default is passed in, so pressing Enter keeps it.
      res = GetPatternName(doc, mode, ref hatch_name);
      if (res != Result.Success) return res;

      var hatch_pattern = doc.HatchPatterns.FindName(hatch_name);
      // An existing pattern is overwritten only after explicit confirmation; declining leaves it
      // unchanged and still returns Success.
      if (hatch_pattern != null)
      {
        var replace = false;
        res = RhinoGet.GetBool(string.Format(Localization.LocalizeString("The \"{0}\" hatch pattern already exists. Do you want to replace it? ", 2855), hatch_name), false, Localization.LocalizeString("No", 2856), Localization.LocalizeString("Yes", 2857), ref replace);
        if (res != Result.Success)
          return res;

        if (!replace)
          return res;
      }
      else hatch_pattern = new HatchPattern { Name = hatch_name };

      // Every pattern built here is a line fill in millimeters or inches; model patterns also keep
      // model distances.
      hatch_pattern.FillType = HatchPatternFillType.Lines;
      hatch_pattern.SetHatchLines(hatches);
      hatch_pattern.PatternUnitSystem = unit_system;
      hatch_pattern.AlwaysModelDistances = is_model_pattern;

      var hatch_index = -1;
      var succeeded = false;

      // A negative index marks a pattern not yet in the table, which is added; a found pattern is
      // modified in place at its own index.
      if (hatch_pattern.Index < 0)
      {
        hatch_index = doc.HatchPatterns.Add(hatch_pattern);
        succeeded = hatch_index >= 0;
      }
      else
      {
        hatch_index = hatch_pattern.Index;
        succeeded = doc.HatchPatterns.Modify(hatch_pattern, hatch_pattern.Index, false);
      }

      if (succeeded)
      {
        // A successful add or replace also makes the pattern current.
        doc.HatchPatterns.CurrentHatchPatternIndex = hatch_index;
        RhinoApp.WriteLine(Localization.LocalizeString($"Hatch pattern \"{hatch_pattern.Name}\" added.", 4244));
      }

      return (succeeded) ? Result.Success : Result.Failure;
    }

    /// <summary>
    /// Chooses millimeters for metric documents and inches otherwise. It reads page units in page
    /// space and model units elsewhere, and returns through factor the scale into the chosen unit;
    /// a document in feet gives inches and 12.
    /// </summary>
    private static UnitSystem GetUnitSystem(RhinoDoc doc, out double factor)
    {
      var use_model = doc.ActiveSpace != ActiveSpace.PageSpace;
      var unit = use_model ? doc.ModelUnits : doc.PageUnits;
      var new_unit = doc.IsMetricUnitSystem(use_model)
        ? LengthUnit.Millimeters
        : LengthUnit.Inches;

      factor = LengthUnit.Scale(unit, new_unit);

      return new_unit.ToUnitSystem(out var _);
    }

    /// <summary>
    /// Deletes the pattern named at the prompt. No default name is passed, so an empty entry is not
    /// accepted. Scripted runs pass true as the quiet argument; a refused delete or an unknown name
    /// yields Failure.
    /// </summary>
    private Result OptionDelete(RhinoDoc doc, RunMode mode)
    {
      string name = null;
      var res = GetPatternName(doc, mode, ref name);
      if (res != Result.Success) return res;

      var hatch = doc.HatchPatterns.FindName(name);
      if (hatch != null)
      {
        if (!doc.HatchPatterns.Delete(hatch, mode == RunMode.Scripted)) return Result.Failure;
      }
      else
      {
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("The hatch pattern \"{0}\" does not exists.", 2858), name));
        return Result.Failure;
      }

      return Result.Success;
    }

    /// <summary>
    /// Reads every pattern in the chosen file, lets an interactive user tick which ones to keep,
    /// then adds each. A file that yields no collection gives Failure.
    /// </summary>
    private Result OptionImport(RhinoDoc doc, RunMode mode)
    {
      var res = GetExistingFilePath(doc, mode, Localization.LocalizeString("Name of the file to import", 2859), false, out var path);
      if (res != Result.Success) return res;

      // Messages are suppressed in scripted runs through the quiet argument.
      var hatches = HatchPattern.ReadFromFile(path, mode == RunMode.Scripted);
      if (hatches != null)
      {
        if (mode == RunMode.Interactive)
        {
          var dialog = new Rhino.UI.DialogPanels.HatchImportUi(hatches);
          res = dialog.ShowModal(RhinoEtoApp.MainWindow);
          if (res != Result.Success) return res;

          // Only checked rows are imported; an empty selection imports nothing but still returns
          // Success.
          hatches = dialog.HatchCollection.Where(x => x.Checked).Select(x => x.HatchPattern).ToArray();
        }

        foreach (var hatch in hatches)
        {
          // A negative index means the pattern was not added; when a pattern of that name exists,
          // its definition is overwritten instead.
          if (doc.HatchPatterns.Add(hatch) < 0)
          {
            var original = doc.HatchPatterns.FindName(hatch.Name);
            if (original != null)
            {
              doc.HatchPatterns.Modify(hatch, original.Index, mode == RunMode.Scripted);
            }
          }
        }

        return Result.Success;
      }

      return Result.Failure;
    }

    /// <summary>
    /// Interactive runs choose patterns in a dialog and can write several to one file; scripted
    /// runs export a single named pattern. In both cases the suggested file name comes from the
    /// pattern name.
    /// </summary>
    private Result OptionExport(RhinoDoc doc, RunMode mode)
    {
      if (mode == RunMode.Interactive)
      {
        // Deleted and reference patterns are left out; with none left there is nothing to export.
        var patterns = doc.HatchPatterns.Where(x => !x.IsDeleted && !x.IsReference).ToList();
        if (patterns.Count == 0) return Result.Nothing;

        var dialog = new Rhino.UI.DialogPanels.HatchExportUi(patterns);
        var res = dialog.ShowModal(RhinoEtoApp.MainWindow);
        if (res != Result.Success) return res;

        var hatches = dialog.HatchCollection.Where(x => x.Checked).Select(x => x.HatchPattern).ToArray();
        if (hatches.Length == 0) return Result.Nothing;

        // Suggests the pattern's own name for a single pattern and a generic name for several.
        var path = (hatches.Length == 1) ? hatches[0].Name : "HatchPatterns";
        res = GetNewFilePath(doc, mode, Localization.LocalizeString("Name of the file to export", 4257), false, ref path);
        if (res != Result.Success) return res;

        return (HatchPattern.WriteToFile(path, hatches)) ? Result.Success : Result.Failure;
      }
      else
      {
        // Scripted export passes no default, so a name must be typed.
        string name = null;
        var res = GetPatternName(doc, mode, ref name);
        if (res != Result.Success) return res;

        var hatch = doc.HatchPatterns.FindName(name);
        if (hatch != null)
        {
          var path = hatch.Name;
          res = GetNewFilePath(doc, mode, Localization.LocalizeString("Name of the file to export", 4257), false, ref path);
          if (res != Result.Success) return res;

          if (!HatchPattern.WriteToFile(path, hatch)) return Result.Failure;
        }
        else
        {
          RhinoApp.WriteLine(string.Format(Localization.LocalizeString("The hatch pattern \"{0}\" does not exists.", 2858), name));
          return Result.Failure;
        }
      }

      return Result.Success;
    }

    /// <summary>
    /// Takes either a typed path or the Browse option, which opens a file dialog filtered to .pat
    /// and .3dm files. An unconfirmed dialog returns Cancel. Otherwise the getter's command result
    /// is returned, and filePath stays null unless a string was typed.
    /// </summary>
    private static Result GetExistingFilePath(RhinoDoc doc, RunMode mode, string prompt, bool acceptNothing, out string filePath)
    {
      using (var getStr = new GetString())
      {
        // The out parameter must be assigned on every path, including cancel.
        filePath = default;
        getStr.SetCommandPrompt(prompt);
        getStr.AcceptNothing(acceptNothing);
        getStr.AddOption(Localization.LocalizeString("Browse", 2860));

        switch (getStr.Get())
        {
          case GetResult.Option:
            var dialog = new Eto.Forms.OpenFileDialog
            {
              MultiSelect = false,
              Title = Localization.LocalizeString("Import Hatch Pattern", 1825)
            };

            dialog.Filters.Add(new Eto.Forms.FileFilter
            {
              Name = Localization.LocalizeString("Supported Files (*.*)", 1798),
              Extensions = new[]
              {
                  Localization.LocalizeString("*.pat", 1828), Localization.LocalizeString("*.3dm", 1801)
              }
            });
            dialog.Filters.Add(new Eto.Forms.FileFilter
            {
              Name = Localization.LocalizeString("Rhino 3D Models (*.3dm)", 1793),
              Extensions = new[] { Localization.LocalizeString("*.3dm", 1794) }
            });
            dialog.Filters.Add(new Eto.Forms.FileFilter
            {
              Name = Localization.LocalizeString("Hatch Pattern Files (*.pat)", 1826),
              Extensions = new[] { Localization.LocalizeString("*.pat", 1827) }
            });

            if (dialog.ShowDialog(RhinoEtoApp.MainWindowForDocument(doc)) != Eto.Forms.DialogResult.Ok)
              return Result.Cancel;

            filePath = dialog.FileName;
            return Result.Success;

          case GetResult.String:
            filePath = getStr.StringResult();
            break;

          case GetResult.Cancel:
            break;
        }

        return getStr.CommandResult();
      }
    }

    /// <summary>
    /// Works like GetExistingFilePath, but Browse opens a save dialog prefilled with filePath and
    /// filtered to .pat files. filePath changes only when a string is typed or the dialog is
    /// confirmed.
    /// </summary>
    private static Result GetNewFilePath(RhinoDoc doc, RunMode mode, string prompt, bool acceptNothing, ref string filePath)
    {
      using (var getStr = new GetString())
      {
        getStr.SetCommandPrompt(prompt);
        getStr.AcceptNothing(acceptNothing);
        getStr.AddOption(Localization.LocalizeString("Browse", 2860));

        switch (getStr.Get())
        {
          case GetResult.Option:
            var dialog = new Eto.Forms.SaveFileDialog
            {
              Title = Localization.LocalizeString("Export Hatch Pattern", 4258),
              FileName = filePath
            };

            dialog.Filters.Add(new Eto.Forms.FileFilter
            {
              Name = Localization.LocalizeString("Hatch Pattern Files (*.pat)", 1826),
              Extensions = new[] { Localization.LocalizeString("*.pat", 1827) }
            });

            if (dialog.ShowDialog(RhinoEtoApp.MainWindowForDocument(doc)) != Eto.Forms.DialogResult.Ok)
              return Result.Cancel;

            filePath = dialog.FileName;
            return Result.Success;

          case GetResult.String:
            filePath = getStr.StringResult();
            break;

          case GetResult.Cancel:
            break;
        }

        return getStr.CommandResult();
      }
    }

    /// <summary>
    /// When the caller passes a non-null default, Enter is accepted and keeps it. Interactive runs
    /// read a literal string so names can contain spaces; scripted runs use a plain get. Only
    /// Cancel gives a non-success result.
    /// </summary>
    private static Result GetPatternName(RhinoDoc doc, RunMode mode, ref string patternName)
    {
      var getStr = new GetString();
      getStr.AcceptNothing(patternName != null);
      getStr.SetCommandPrompt(Localization.LocalizeString("Hatch pattern name", 2861));

      var res = mode == RunMode.Interactive ? getStr.GetLiteralString() : getStr.Get();
      switch (res)
      {
        case GetResult.Cancel:
          return Result.Cancel;

        case GetResult.String:
          patternName = getStr.StringResult();
          break;

        case GetResult.Nothing:
          break;
      }

      return Result.Success;
    }

    /// <summary>
    /// Line2d handles the 2D geometry and clipping, PatternDomain holds the sorted table of grid
    /// directions, and PatternLine snaps one segment onto that table.
    /// </summary>
    private static class PatternBuilder
    {
      /// <summary>
      /// The constructor orders the endpoints by Y, so From never lies above To and the segment's
      /// input direction is not kept.
      /// </summary>
      public readonly struct Line2d
      {
        [Flags]
        private enum OutCode // As defined by Cohen-Sutherland algorithm
        {
          Inside = 0, // 0000
          Left = 1,   // 0001
          Right = 2,  // 0010
          Bottom = 4, // 0100
          Top = 8,    // 1000
        }

        public readonly Point2d From;
        public readonly Point2d To;

        public Line2d(Point2d start_p, Point2d end_p)
        {
          // When the Y values are equal, the given order is kept.
          From = (start_p.Y <= end_p.Y) ? start_p : end_p;
          To = (start_p.Y <= end_p.Y) ? end_p : start_p;
        }

        public override string ToString() { return $"{{{From}}}, {{{To}}}"; }

        public Vector2d Direction => To - From;

        /// <summary>
        /// Because To.Y is never below From.Y, Atan2 yields 0 to pi here; a horizontal segment
        /// pointing left gives pi and a zero-length one gives 0.
        /// </summary>
        public double Angle { get { var angle = Math.Atan2(To.Y - From.Y, To.X - From.X); return (angle >= 0) ? angle : angle + (2 * Math.PI); } }

        public Point2d Center => new Point2d((To.X + From.X) * 0.5, (To.Y + From.Y) * 0.5);

        public double Length => Direction.Length;

        /// <summary>
        /// Uses the cross product of the vectors from the point to each end, which is twice the
        /// triangle area, so the tolerance is an area that scales with segment length, not a
        /// distance.
        /// </summary>
        public bool IsPointOnLine(in Point2d point, double tolerance = ZeroTol)
        {
          return Math.Abs((From.X - point.X) * (To.Y - point.Y) - (From.Y - point.Y) * (To.X - point.X)) <= tolerance;
        }

        /// <summary>
        /// Intersects the infinite lines through both segments with 2x2 determinants; parallel or
        /// coincident lines give a zero divisor and null. The lines y=x and y=1-x give (0.5, 0.5).
        /// </summary>
        public Point2d? Intersect(Line2d pat_line)
        {
          double det(Point2d g, Point2d h) => g.X * h.Y - g.Y * h.X;
          var x_vec = new Point2d(From.X - To.X, pat_line.From.X - pat_line.To.X);
          var y_vec = new Point2d(From.Y - To.Y, pat_line.From.Y - pat_line.To.Y);

          var div = det(x_vec, y_vec);
          if (div == 0) return null;

          var d = new Point2d(det(From, To), det(pat_line.From, pat_line.To));
          var x = det(d, x_vec) / div;
          var y = det(d, y_vec) / div;

          return new Point2d(x, y);
        }

        /// <summary>
        /// Rotates counterclockwise by angle radians about origin, or about the coordinate origin
        /// when none is given.
        /// </summary>
        private static Point2d Rotate(Point2d point, double angle, Point2d? origin = null)
        {
          var o = origin ?? Point2d.Origin;
          var dx = point.X - o.X;
          var dy = point.Y - o.Y;

          var rx = o.X + dx * Math.Cos(angle) - dy * Math.Sin(angle);
          var ry = o.Y + dx * Math.Sin(angle) + dy * Math.Cos(angle);

          return new Point2d(rx, ry);
        }

        /// <summary>
        /// The result goes through the constructor again, so its endpoints are re-ordered by Y.
        /// </summary>
        public Line2d Rotate(double angle, Point2d? origin = null)
        {
          return new Line2d(Rotate(From, angle, origin), Rotate(To, angle, origin));
        }

        /// <summary>
        /// A point can carry at most one flag per axis, so the corner regions combine two flags.
        /// </summary>
        private static OutCode IsPointOutside(Point2d point, Interval x, Interval y)
        {
          var code = OutCode.Inside;
          if (point.X < x.Min) // to the left of rectangle
            code |= OutCode.Left;
          else if (point.X > x.Max) // to the right of rectangle
            code |= OutCode.Right;
          if (point.Y < y.Min) // below the rectangle
            code |= OutCode.Bottom;
          else if (point.Y > y.Max) // above the rectangle
            code |= OutCode.Top;

          return code;
        }

        /// <summary>
        /// Cohen-Sutherland clipping to the closed rectangle: each pass moves one outside endpoint
        /// onto the border it crosses, until both ends are inside or both lie beyond a shared
        /// border. Points on the border count as inside. For x 0..1 and y 0..0.5, the segment
        /// (0.5,0.25)-(0.5,1) ends at (0.5,0.5).
        /// </summary>
        public Line2d? Clip(Interval x, Interval y)
        {
          //https://www.geeksforgeeks.org/line-clipping-set-2-cyrus-beck-algorithm/
          //https://www.geeksforgeeks.org/liang-barsky-algorithm/
          //https://www.geeksforgeeks.org/cohen-sutherland-algorithm/
          var start = From;
          var end = To;

          var code1 = IsPointOutside(start, x, y);
          var code2 = IsPointOutside(end, x, y);

          while (true)
          {
            if ((code1 | code2) == 0) // both points are inside box
              return new Line2d(start, end);

            // A shared flag means both ends lie beyond the same border, so the segment cannot
            // enter the rectangle.
            if ((code1 & code2) != 0) // both points are outside window
              return null;

            // At least one endpoint is outside the clip rectangle; pick it.
            var outside = (code1 != OutCode.Inside) ? code1 : code2;

            double x1 = 0;
            double y1 = 0;

            // Top and Bottom are handled before Right and Left; the divisor is never zero, because
            // the other endpoint is not beyond that same border.
            if (outside.HasFlag(OutCode.Top)) // point is above the clip window
            {
              y1 = y.Max;
              x1 = start.X + (end.X - start.X) * (y.Max - start.Y) / (end.Y - start.Y);
            }
            else if (outside.HasFlag(OutCode.Bottom)) // point is below the clip window
            {
              y1 = y.Min;
              x1 = start.X + (end.X - start.X) * (y.Min - start.Y) / (end.Y - start.Y);
            }
            else if (outside.HasFlag(OutCode.Right)) // point is to the right of clip window
            {
              x1 = x.Max;
              y1 = start.Y + (end.Y - start.Y) * (x.Max - start.X) / (end.X - start.X);
            }
            else if (outside.HasFlag(OutCode.Left)) // point is to the left of clip window
            {
              x1 = x.Min;
              y1 = start.Y + (end.Y - start.Y) * (x.Min - start.X) / (end.X - start.X);
            }

            // The two codes always differ at this point, so comparing against code1 identifies the
            // endpoint that was picked.
            if (outside == code1)
            {
              // We moved points1, recalculate bitcodes
              start.X = x1;
              start.Y = y1;
              code1 = IsPointOutside(start, x, y);
            }
            else
            {
              // We moved points2, recalculate bitcodes
              end.X = x1;
              end.Y = y1;
              code2 = IsPointOutside(end, x, y);
            }
          }
        }
      }

      /// <summary>
      /// Entries compare by GridAngle alone; the NaN defaults mark values that a key entry does not
      /// carry.
      /// </summary>
      public abstract class PatternGrid : IComparable<PatternGrid>
      {
        public virtual double GridAngle { get; } // Radians
        public virtual double Shift => double.NaN;
        public virtual double Offset => double.NaN;
        public virtual double Span => double.NaN;
        public int CompareTo(PatternGrid other) { return GridAngle.CompareTo(other.GridAngle); }
      }

      /// <summary>
      /// Angle-only entry used as the search key for the binary search over the sorted table.
      /// </summary>
      public class PatternGridKey : PatternGrid
      {
        public PatternGridKey(double angle)
        {
          GridAngle = angle;
        }
        public override double GridAngle { get; }
      }

      /// <summary>
      /// One repeat direction of the tile lattice, from the origin to the far corner of a block of
      /// u_tiles by v_tiles tiles. Directions above the tile diagonal swap the u and v roles, so
      /// Offset and Shift only handle the case below the diagonal. _flipped selects the mirrored
      /// grid angle and the sign of the offset.
      /// </summary>
      public class PatternGridInstance : PatternGrid
      {
        public readonly Vector2d _domain;
        public readonly bool _flipped;
        public readonly double _diag_angle;
        public readonly Line2d _axis_line;
        public readonly double _angle;
        public readonly int _u_tiles;
        public readonly int _v_tiles;
        public readonly double _domain_u;
        public readonly double _domain_v;
        public readonly double _offset_direction;

        public PatternGridInstance(Vector2d domain, double diag_angle, int u_tiles, int v_tiles, bool flipped = false)
        {
          _domain = domain;
          _flipped = flipped;
          _diag_angle = diag_angle;
          _axis_line = new Line2d(Point2d.Origin, new Point2d(_domain.X * u_tiles, _domain.Y * v_tiles));

          // For a 1 by 0.5 tile the diagonal is about 0.4636 rad. A 1 by 1 block has that same
          // angle and keeps the roles, while a 1 by 2 block sits at about 0.785 rad and swaps
          // them.
          if (_axis_line.Angle <= _diag_angle) // axis line is lower than the diagonal
          {
            _offset_direction = _flipped ? 1 : -1;
            _angle = _axis_line.Angle;
            _u_tiles = u_tiles;
            _v_tiles = v_tiles;
            _domain_u = _domain.X;
            _domain_v = _domain.Y;
          }
          else
          {
            _offset_direction = _flipped ? -1 : 1;
            _angle = _flipped ? _axis_line.Angle - Math.PI * 0.5 : Math.PI * 0.5 - _axis_line.Angle;
            _u_tiles = v_tiles;
            _v_tiles = u_tiles;
            _domain_u = _domain.Y;
            _domain_v = _domain.X;
          }
        }

        public bool IsValid() { return !double.IsNaN(Shift); }

        /// <summary>
        /// The two orientations give mirrored angles; the 1 by 0.5 single-tile diagonal reports
        /// about 2.678 unflipped and 0.4636 flipped.
        /// </summary>
        public override double GridAngle => (!_flipped) ? Math.PI - _axis_line.Angle : _axis_line.Angle;

        /// <summary>
        /// Delta V in axis parallel space.
        /// </summary>
        public override double Offset
        {
          get
          {
            // For a 1 by 0.5 tile and a one-tile block, _angle is about 0.4636, so the magnitude
            // is 0.5 times cos(0.4636), about 0.447.
            if (_angle < Math.PI * 0.5)
            //v_length * cos(angle) / u_tiles
            {
              return Math.Abs(_domain_v * Math.Cos(_angle) / _u_tiles) * _offset_direction;
            }
            else
            //u_length * sin(angle) / v_tiles
            {
              return Math.Abs(_domain_u * Math.Sin(_angle) / _v_tiles) * _offset_direction;
            }
          }
        }

        /// <summary>
        /// Delta U in axis parallel space.
        /// </summary>
        public override double Shift
        {
          get
          {
            // A zero _angle (horizontal, or vertical after the swap) needs no shift; a single-tile
            // diagonal uses the projected tile width, about 0.894 for a 1 by 0.5 tile.
            if (_angle == 0) return 0.0;
            else if (_u_tiles == 1 && _v_tiles == 1) return Math.Abs(_domain_u * Math.Cos(_angle));
            // Otherwise the axis line is moved sideways by the offset, and the tile corners are
            // searched for one lying on the moved line. The distance from the moved line's start
            // to that corner is the shift; no hit gives NaN, which marks the grid invalid.
            var offset = Offset;

            var offset_h = Math.Abs(offset * Math.Sin(_angle));
            // offset_vec points right and down, perpendicular to a line at _angle, with the length
            // of the offset.
            var offset_v = -Math.Abs(offset * Math.Cos(_angle));
            var offset_vec = new Vector2d(offset_h, offset_v);

            var origin = Point2d.Origin;
            var corner = new Point2d(_domain_u * _u_tiles, _domain_v * _v_tiles);

            var origin_off = origin + offset_vec;
            var corner_off = corner + offset_vec;
            var offset_line = new Line2d(origin_off, corner_off);

            var origin_hit = FindGridPointOnLine(in offset_line);
            if (origin_hit.HasValue)
            {
              var hit = origin_hit.GetValueOrDefault();
              return offset_line.From.DistanceTo(hit);
            }

            return double.NaN;
          }
        }

        /// <summary>
        /// Distance after which the line pattern repeats; Dashes splits it into a dash and a gap.
        /// </summary>
        public override double Span => _axis_line.Length;

        /// <summary>
        /// Scans the corners of the block, excluding its far row and column; the first collinear
        /// corner found is returned.
        /// </summary>
        private Point2d? FindGridPointOnLine(in Line2d offset_line)
        {
          for (int u = 0; u < _u_tiles; u++)
          {
            for (int v = 0; v < _v_tiles; v++)
            {
              var pos = new Point2d(_domain_u * u, _domain_v * v);
              if (offset_line.IsPointOnLine(in pos, ZeroTol))
                return pos;
            }
          }

          return null;
        }
      }

      /// <summary>
      /// Normalized tile bounds plus the sorted table of grid directions that fit within a search
      /// size. _target_domain starts at the model or detail limit and grows in Expand, which
      /// rebuilds the table.
      /// </summary>
      public class PatternDomain
      {
        public Point2d _origin;
        public Point2d _corner;
        public Vector2d _bounds;
        public Vector2d u_vec;
        public Vector2d v_vec;
        public Line2d diagonal;
        public double _max_domain;
        public double _target_domain;
        public bool _expandable;
        private List<PatternGrid> _safe_angles;

        public PatternDomain(double start_u, double start_v, double end_u, double end_v, bool model_pattern, bool expandable)
        {
          _origin = new Point2d(Math.Min(start_u, end_u), Math.Min(start_v, end_v));
          _corner = new Point2d(Math.Max(start_u, end_u), Math.Max(start_v, end_v));
          _bounds = _corner - _origin;
          // Zero width or height throws, because every grid direction is derived from both sides.
          if (IsZero()) throw new Exception("Can not process zero domain.");
          u_vec = new Vector2d(_bounds.X, 0);
          v_vec = new Vector2d(0, _bounds.Y);

          if (model_pattern)
            _max_domain = MaxModelDomain;
          else
            _max_domain = MaxDetailDomain;

          _expandable = expandable;

          _target_domain = _max_domain;

          diagonal = new Line2d(Point2d.Origin, new Point2d(_bounds.X, _bounds.Y));

          CalculateSafeAngles();
        }

        private bool IsZero()
        {
          return _bounds.X == 0 || _bounds.Y == 0;
        }

        /// <summary>
        /// Collection of all boundary tiling angles.
        /// </summary>
        private void CalculateSafeAngles()
        {
          int u_tiles = 1;
          int v_tiles = 1;

          // Horizontal grids come in both orientations, with angles 0 and pi; the vertical grid is
          // added once, at pi/2.
          _safe_angles = new List<PatternGrid>
          {
            new PatternGridInstance(_bounds, diagonal.Angle, u_tiles, 0),
            new PatternGridInstance(_bounds, diagonal.Angle, u_tiles, 0, true),

            new PatternGridInstance(_bounds, diagonal.Angle, u_tiles, v_tiles),
            new PatternGridInstance(_bounds, diagonal.Angle, u_tiles, v_tiles, true),

            new PatternGridInstance(_bounds, diagonal.Angle, 0, v_tiles),
          };

          // Ratio 1 is pre-registered because 1 by 1 blocks are already seeded. For a 1 by 0.5
          // tile and a target of 100, u runs to 50 and v to 100, and a 2 by 4 block is skipped
          // once 1 by 2 has been added.
          var hashes = new HashSet<double> { 1 };
          for (; _bounds.X * u_tiles <= _target_domain * 0.5; u_tiles++)
          {
            v_tiles = 1;
            for (; _bounds.Y * v_tiles <= _target_domain * 0.5; v_tiles++)
            {
              var hash = Math.Round(((double)v_tiles / u_tiles), 3);
              if (hashes.Contains(hash)) continue;

              var param = new PatternGridInstance(_bounds, diagonal.Angle, u_tiles, v_tiles);
              // Both orientations must have a valid shift; otherwise neither is added, and the
              // ratio stays free for a later block.
              if (!param.IsValid()) continue;

              var param_flip = new PatternGridInstance(_bounds, diagonal.Angle, u_tiles, v_tiles, true);
              if (!param_flip.IsValid()) continue;

              _safe_angles.Add(param);
              _safe_angles.Add(param_flip);
              hashes.Add(hash);
            }
          }

          // Sorting by GridAngle is what makes the binary search in GetGridParams valid.
          _safe_angles.Sort();
        }

        /// <summary>
        /// Grows the target by half the base limit and rebuilds the table, until the target exceeds
        /// eight times the limit. From a model limit of 100, that allows at most 15 expansions,
        /// ending at 850.
        /// </summary>
        private bool Expand()
        {
          if (_target_domain > _max_domain * MaxDomainMult) return false;
          _target_domain = _target_domain + _max_domain * 0.5;
          CalculateSafeAngles();
          return true;
        }

        /// <summary>
        /// Returns the entry whose grid angle is closest to axis_angle. A miss gives the complement
        /// of the insertion index. Because the table holds angle 0 and segment angles are never
        /// negative, that index is at least 1. An insertion point at or past the last index returns
        /// the last entry.
        /// </summary>
        private PatternGrid GetGridParams(double axis_angle)
        {
          var key = new PatternGridKey(axis_angle);
          var id = _safe_angles.BinarySearch(key);

          if (id >= 0)
          {
            return _safe_angles[id];
          }
          else
          {
            if (id < 0) // No exact match
              id = ~id;

            if (id >= _safe_angles.Count - 1) // last element
              return _safe_angles[_safe_angles.Count - 1];

            var left_test = axis_angle - _safe_angles[id - 1].GridAngle;
            var right_test = _safe_angles[id].GridAngle - axis_angle;

            // Ties go to the entry with the larger angle.
            return (left_test < right_test) ? _safe_angles[id - 1] : _safe_angles[id];
          }
        }

        private double GetRequiredCorrection(double axis_angle)
        {
          // Absolute angle error, in radians, between the segment and its nearest grid.
          var match = GetGridParams(axis_angle).GridAngle;
          return Math.Abs(axis_angle - match);
        }

        public PatternGrid GetBestAngle(double axis_angle)
        {
          // While the nearest grid is 0.01 radian or more away, the search is enlarged to offer
          // finer directions; once expansion stops, the closest grid so far is used.
          if (_expandable)
          {
            while (GetRequiredCorrection(axis_angle) >= AngleCorrRatio)
            {
              if (!Expand()) break;
            }
          }

          return GetGridParams(axis_angle);
        }
      }

      /// <summary>
      /// Stroke is the input segment rotated about its midpoint to the grid angle, keeping its
      /// length; the grid supplies the spacing and the repeat length.
      /// </summary>
      public class PatternLine
      {
        private readonly PatternDomain _domain;
        private readonly PatternGrid _grid;
        private readonly Line2d Stroke;

        public PatternLine(PatternDomain pat_domain, in Line2d line)
        {
          _domain = pat_domain;
          _grid = _domain.GetBestAngle(line.Angle);
          // Rotating about the center keeps the midpoint fixed; a segment at 0.45 rad snapped to
          // 0.4636 turns by about 0.014 rad.
          Stroke = line.Rotate(Angle - line.Angle, origin: line.Center);
        }

        public double Angle => _grid.GridAngle;

        public Point2d Origin
        {
          get
          {
            // Grids up to pi/2 are anchored at the tile origin and steeper ones at the
            // bottom-right corner; the stroke end nearer that anchor becomes the base point.
            var origin = (Angle <= Math.PI * 0.5) ? Point2d.Origin : new Point2d(_domain.u_vec.Length, 0);
            double dist_sqr_1 = origin.DistanceToSquared(Stroke.From);
            double dist_sqr_2 = origin.DistanceToSquared(Stroke.To);

            return (dist_sqr_1 <= dist_sqr_2) ? Stroke.From : Stroke.To;
          }
        }

        public double Shift => _grid.Shift;

        public double Offset => _grid.Offset;

        public double[] Dashes
        {
          get
          {
            // One positive dash of the stroke length and a negative gap for the rest of the span;
            // a span of 1.118 and a stroke of 0.3 give {0.3, -0.818}.
            var length = Stroke.Length;
            var span = _grid.Span - length;

            return new[] { length, -span };
          }
        }
      }
    }

    #region Constants
    /// <summary>
    /// Tolerance for grid corner hits, compared against a cross-product area in normalized units.
    /// </summary>
    private const double ZeroTol = 5e-6;
    private const int CoordResolution = 16;

    /// <summary>
    /// Half of these limits bounds the normalized block size searched for grid directions; model
    /// patterns start from 100 and detail patterns from 10.
    /// </summary>
    private const double MaxModelDomain = 100;
    private const double MaxDetailDomain = 10;
    /// <summary>
    /// Expansion stops once the target exceeds this multiple of the base limit.
    /// </summary>
    private const int MaxDomainMult = 8;

    private const int RatioResolution = 2;

    /// <summary>
    /// Snapping error in radians, about 0.57 degrees, at or above which an expandable domain is
    /// enlarged.
    /// </summary>
    private const double AngleCorrRatio = 0.01;

    #endregion
  }
}
