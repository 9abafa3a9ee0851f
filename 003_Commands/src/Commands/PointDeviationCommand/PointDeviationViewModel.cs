/*
 * Runs a point-deviation test for one Rhino document: it measures how far each input point lies
 * from a set of selected objects, keeps statistics on those distances and draws color-coded hairs
 * or points for them. Per document, one instance is cached in the document's runtime data and
 * looked up by serial number. GetClosestPoints fills the parallel lists UsedPoints and Hairs.
 * TestPoints turns them into DistanceAndAngles and the statistics. Apply and CreateHairs pass the
 * results to Display, and Finish can bake them as layered lines. Callers clear Hairs and
 * UsedPoints to force a fresh closest-point search; replace and delete events on tracked objects
 * do this and then rerun the test.
 */
using Eto.Drawing;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Commands.Commands.PointDeviationCommand
{
  /// <summary>
  /// Holds all input, cached results and settings for one document; settings are read from and
  /// written back to the command's settings store as they change.
  /// </summary>
  internal class PointDeviationViewModel: ViewModel, IDisposable
  {
    /// <summary>
    /// The document is kept by runtime serial number instead of by reference, so Document resolves
    /// it again on each access and is null once that document is gone.
    /// </summary>
    readonly uint m_document_run_time_serial_number;
    /// <summary>
    /// Creates the instance for a document on first request and returns the cached one afterwards;
    /// a null document gives null.
    /// </summary>
    public static PointDeviationViewModel FromDocument(RhinoDoc doc) =>
      doc?.RuntimeData.GetValue(typeof(PointDeviationViewModel), _ => new PointDeviationViewModel(doc.RuntimeSerialNumber)) as PointDeviationViewModel;
    public static PointDeviationViewModel FromDocument(uint documentSerialNumber) =>
      FromDocument(RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber));

    PointDeviationCommand Command => PointDeviationCommand.Instance;
    /// <summary>
    /// Resolved on every access; callers that use it more than once should tolerate null.
    /// </summary>
    public RhinoDoc Document => RhinoDoc.FromRuntimeSerialNumber(m_document_run_time_serial_number);
    public Display Display { get; }

    /// <summary>
    /// Set while a replace event is handled, so that the next delete notification returns early
    /// without removing the object id from Objects.
    /// </summary>
    bool m_b_replace_object;
    /// <summary>
    /// While a replace is handled, FindObject answers lookups of the old object's id with this new
    /// object, so the test runs on the replacement geometry.
    /// </summary>
    RhinoObject m_replace_object_new;
    RhinoObject m_replace_object_old;

    string m_min_distance_string;
    double m_min_distance;
    string m_max_distance_string;
    double m_max_distance;
    string m_point_count_string;
    int m_point_count;
    string m_mean_distance_string;
    double m_mean_distance;
    string m_median_distance_string;
    double m_median_distance;
    string m_standard_deviation_string;
    double m_standard_deviation;

    Color m_good_color;
    Color m_low_color;
    Color m_medium_color;
    Color m_high_color;
    Color m_bad_color;

    bool m_enabled;
    bool m_create_lines;
    bool m_show_hair = true;
    bool m_auto_update = true;
    bool m_clear_before_test = false;

    /// <summary>
    /// Index i of DistanceAndAngles, UsedPoints and Hairs all describe the same point/object
    /// pairing, and CreateHairs reads them together by that index.
    /// </summary>
    public readonly List<DistAnglePair> DistanceAndAngles = new List<DistAnglePair>();
    public readonly List<Point3d> InputPoints = new List<Point3d>();
    /// <summary>
    /// Points that came from point clouds, kept as a set only so CreateHairs can mark them when
    /// drawing.
    /// </summary>
    public readonly HashSet<Point3d> CloudInputPoints = new HashSet<Point3d>();
    /// <summary>
    /// A point near several objects appears once per object, so this list can be longer than
    /// InputPoints and can hold duplicates.
    /// </summary>
    public readonly List<Point3d> UsedPoints = new List<Point3d>();
    public readonly List<Guid> Objects = new List<Guid>();
    /// <summary>
    /// Each entry's ObjInd indexes Objects, and its stored parameters are evaluated again later by
    /// EvaluateGeometry.
    /// </summary>
    public readonly List<PointOnGeometry> Hairs = new List<PointOnGeometry>();

    double m_hair_scale;
    double m_proximity_angle;
    int m_curve_divisions;
    int m_surface_min_point_count;
    double m_good_distance;
    double m_bad_distance;
    double m_ignore_distance;

    string m_GoodDistanceText;
    string m_BadDistanceText;
    string m_IgnoreDistanceText;

    public PointDeviationViewModel(uint documentRunTimeSerialNumber)
    {
      m_document_run_time_serial_number = documentRunTimeSerialNumber;

      // Display must exist before the settings below are applied, because assigning IgnoreDistance
      // can call TestPoints and Apply, which use Display.
      Display = new Display(documentRunTimeSerialNumber);
      Display.ClearHairs();

      // The default is the document's angle tolerance in degrees, floored after adding 0.05; with
      // no document it falls back to 1 radian's worth of 1 degree, giving floor(1.05) = 1.
      ProximityAngle = Command.Settings.GetDouble("ProximityAngle", Math.Floor(RhinoMath.ToDegrees(Document?.ModelAngleToleranceRadians ?? RhinoMath.ToRadians(1)) + 0.05));
      CurveDivisions = Command.Settings.GetInteger("CurveDivisions", 20);
      SurfaceMinPointCount = Command.Settings.GetInteger("SurfaceMinPointCount", 100, 0, 1000000);
      // Defaults chain off one another: with a tolerance of 0.01, Good is 0.01, Bad is 0.1 and
      // Ignore is 1.0.
      GoodDistance = Command.Settings.GetDouble("GoodDistance", Document?.ModelAbsoluteTolerance ?? 0.01);
      BadDistance = Command.Settings.GetDouble("BadDistance", 10.0 * GoodDistance);
      IgnoreDistance = Command.Settings.GetDouble("IgnoreDistance", 10.0 * BadDistance);

      // Enforces Good < Bad < Ignore, which the color bands in CreateHairs depend on; an
      // out-of-order Bad becomes ten times Good, or ten times the document tolerance when Good is
      // zero.
      if (GoodDistance >= BadDistance)
      {
        if (0.0 != GoodDistance)
          BadDistance = 10.0 * GoodDistance;
        else
          BadDistance = (10.0 * Document?.ModelAbsoluteTolerance) ?? 0.01;
      }
      // Same repair one level up: an Ignore at or below Bad is raised to ten times Bad.
      if (BadDistance >= IgnoreDistance)
        IgnoreDistance = 10.0 * BadDistance;

      HairScale = Command.Settings.GetDouble("HairScale", 10.0);

      m_bad_color = ConvertSystemColor(Command.Settings.GetColor("BadColor", System.Drawing.Color.Red));
      m_high_color = ConvertSystemColor(Command.Settings.GetColor("HighColor", System.Drawing.Color.Yellow));
      m_medium_color = ConvertSystemColor(Command.Settings.GetColor("MediumColor", System.Drawing.Color.Green));
      m_low_color = ConvertSystemColor(Command.Settings.GetColor("LowColor", System.Drawing.Color.Cyan));
      m_good_color = ConvertSystemColor(Command.Settings.GetColor("GoodColor", System.Drawing.Color.Blue));

      Display.SetColor(HairColor.Good, m_good_color);
      Display.SetColor(HairColor.Low, m_low_color);
      Display.SetColor(HairColor.Medium, m_medium_color);
      Display.SetColor(HairColor.High, m_high_color);
      Display.SetColor(HairColor.Bad, m_bad_color);

      // These are static events, so Dispose must unhook them; otherwise the handlers stay attached
      // and keep this instance alive.
      RhinoDoc.ReplaceRhinoObject += OnReplaceRhinoObject;
      RhinoDoc.DeleteRhinoObject += OnDeleteRhinoObject;
    }

    public void Dispose()
    {
      RhinoDoc.ReplaceRhinoObject -= OnReplaceRhinoObject;
      RhinoDoc.DeleteRhinoObject -= OnDeleteRhinoObject;
    }

    /// <summary>
    /// Drops a deleted object from the tracked list and reruns the test on the objects that remain.
    /// </summary>
    void OnDeleteRhinoObject(object sender, RhinoObjectEventArgs args)
    {
      // Swallows the delete notification that follows a handled replace, and clears the flag so
      // later deletes are processed.
      if (m_b_replace_object)
      {
        m_b_replace_object = false;
        return;
      }

      if ((args.TheObject.Document?.RuntimeSerialNumber ?? 0) != m_document_run_time_serial_number)
        return;

      var b_found = false;
      // For the same document this returns the cached instance, normally this object itself.
      var data = FromDocument(args.TheObject.Document);
      if (data != null)
      {
        // Only the first matching id is removed; the loop stops once b_found is set.
        for (var i = 0; i < data.Objects.Count && !b_found; i++)
        {
          if (data.Objects[i] == args.ObjectId)
          {
            data.Objects.RemoveAt(i);
            b_found = true;
          }
        }
      }
      if (!b_found)
        return;

      // When no tracked objects are left, the panel is switched back to its selection mode and no
      // test is run.
      if (data.Objects.Count == 0)
      {
        PointDeviationPanel.FromDocument(m_document_run_time_serial_number)?.SetMode(true, true);
        return;
      }

      // Clearing both lists forces TestPoints to search for closest points again, since it only
      // rebuilds when Hairs is empty.
      data.Hairs.Clear();
      data.UsedPoints.Clear();
      TestPoints();
      Apply();
    }
    /// <summary>
    /// Resolves an object id, substituting the replacement object during replace handling;
    /// otherwise it looks the id up in the document.
    /// </summary>
    RhinoObject FindObject(Guid id)
    {
      if (id != Guid.Empty 
        && (m_replace_object_old?.Id ?? Guid.Empty) == id)
      {
        return m_replace_object_new;
      }
      return Document.Objects.Find(id);
    }
    /// <summary>
    /// Reruns the test when a tracked object is modified, but only while results are being
    /// displayed.
    /// </summary>
    void OnReplaceRhinoObject(object sender, RhinoReplaceObjectEventArgs args)
    {
      if (!Display.Enabled || (args.Document?.RuntimeSerialNumber ?? 0) != m_document_run_time_serial_number)
        return;

      var b_found = false;
      var data = FromDocument(args.Document);
      if (data != null)
      {
        // Unlike the delete handler, the id stays in Objects, because a replaced object keeps its
        // id.
        for( var i = 0; i < data.Objects.Count && !b_found; i++)
        {
          if (data.Objects[i] == args.ObjectId)
          {
            b_found = true;
          }
        }
      }
      if( !b_found)
        return;

      // The state is set before the rerun so that FindObject returns the new geometry while
      // TestPoints and Apply execute.
      m_b_replace_object = true;
      m_replace_object_old = args.OldRhinoObject;
      m_replace_object_new = args.NewRhinoObject;

      data.Hairs.Clear();
      data.UsedPoints.Clear();
      TestPoints();
      Apply();

      // Cleared afterwards so later lookups go to the document again.
      m_replace_object_new = null;
      m_replace_object_old = null;
    }

    /// <summary>
    /// Builds DistanceAndAngles when Hairs is empty, then always recomputes the statistics from it,
    /// so a proximity-angle change only needs a call without clearing the caches.
    /// </summary>
    public void TestPoints()
    {
      MinDistance = 0;
      MaxDistance = 0;

      if (Hairs.Count == 0)
      {
        DistanceAndAngles.Clear();
        // One pair is added per used point below; the capacity set from InputPoints is only a
        // starting size.
        DistanceAndAngles.Capacity = InputPoints.Count;

        GetClosestPoints();

        // Both lists are filled together in GetClosestPoints; if they ever differ the statistics
        // are left at zero min and max and nothing else is updated.
        if (UsedPoints.Count != Hairs.Count)
          return;

        //We can now loop through and test.
        for (var i = 0; i < UsedPoints.Count; i++)
        {
          Point3d cp = Point3d.Unset;
          Vector3d tan = Vector3d.Unset;
          var dimension = -1;
          bool b_good = false;
          if (Hairs[i] != null && 0 <= Hairs[i].ObjInd)
          {
            // Evaluates the stored closest-point parameters on the current geometry to get the
            // foot point and a tangent (curves) or normal (surfaces).
            b_good = EvaluateGeometry(out cp, out tan, out dimension, FindObject(Objects[Hairs[i].ObjInd]), Hairs[i], UsedPoints[i]);
          }
          DistAnglePair pair = new DistAnglePair();
          if (false == b_good)
          {
            // Failed evaluations get the largest distance, so they fall outside the ignore
            // distance and are never counted.
            pair.Dist = double.MaxValue;
          }
          else
          {
            var test_v = cp - UsedPoints[i];
            pair.Dist = test_v.Length;
            // A point lying on the geometry has no usable direction, so it gets Angle 1.0 and
            // always passes the angle test.
            if (pair.Dist < Rhino.RhinoMath.SqrtEpsilon)
            {
              pair.Angle = 1.0;
            }
            else
            {
              test_v.Unitize();
              // For curves, Angle is the sine between the offset and the tangent, i.e. 1 when the
              // offset is perpendicular. Example: a dot of 0.6 gives sqrt(1 - 0.36) = 0.8.
              // Clamping to 0 guards against rounding making val negative.
              if (1 == dimension)
              {

                pair.Angle = test_v * tan;
                var val = 1.0 - Math.Abs(pair.Angle * pair.Angle);
                pair.Angle = (val > 0.0 ? Math.Sqrt(val) : 0.0);
              }
              else
              {
                // For surfaces, Angle is the absolute cosine between the offset and the normal, so
                // points on either side of the surface score the same.
                pair.Angle = Math.Abs(test_v * tan);
              }
            }
          }
          DistanceAndAngles.Add(pair);
        }
      }

      var pCount = 0;
      var totalDistance = 0.0;
      var varianceD2 = 0.0;
      // The proximity angle in degrees becomes a cosine cutoff; a pair passes when Angle >=
      // cutoff. Example: 1 degree gives about 0.99985.
      var cosOutAngle = Math.Cos(ProximityAngle * Math.PI / 180.0);

      var ignoreDist = IgnoreDistance;
      foreach (DistAnglePair dap in DistanceAndAngles)
      {
        // Pairs at or beyond the ignore distance, which include the double.MaxValue failures, do
        // not count toward the statistics.
        if (dap.Dist >= ignoreDist)
          continue;
        if (dap.Angle < cosOutAngle)
          continue;
        pCount++;
        totalDistance += dap.Dist;
        // The sum of squared distances is kept so the standard deviation can be computed in one
        // pass.
        varianceD2 += dap.Dist * dap.Dist;
      }

      var comparer = new DistAngleComparer(cosOutAngle);
      var distAndAngleList = new List<DistAnglePair>(DistanceAndAngles);
      // The comparer puts pairs above the angle cutoff first, in ascending distance, so the
      // counted pairs occupy the front of the list and the ignored far ones follow them.
      distAndAngleList.Sort(comparer);

      // With no passing pair, only MinDistance and MaxDistance are reset; the other statistics
      // keep their earlier values.
      if (pCount > 0)
      {
        MinDistance = distAndAngleList[0].Dist;
        MaxDistance = distAndAngleList[pCount - 1].Dist;
        PointCount = pCount;
        MeanDistance = totalDistance / pCount;
        // Median by position in the sorted front block. Example: pCount 3 takes index 1; pCount 4
        // averages indices 1 and 2.
        if (1 == (pCount % 2) || 1 == pCount)
          MedianDistance = distAndAngleList[(pCount / 2)].Dist;
        else
          MedianDistance = 0.5 * (distAndAngleList[(pCount / 2) - 1].Dist + distAndAngleList[(pCount / 2)].Dist);
        // Sample standard deviation from the running sums. Example: distances 1, 2, 3 give
        // sqrt((14 - 6*2)/2) = 1. A single point gives 0.
        StandardDeviation = (pCount > 1 ? Math.Sqrt((varianceD2 - (totalDistance * (totalDistance / pCount))) / (pCount - 1)) : 0.0);

        // The numeric setters do not raise notifications for the double properties themselves, so
        // they are raised here explicitly.
        RaisePropertyChanged(() => PointCount);
        RaisePropertyChanged(() => MeanDistance);
        RaisePropertyChanged(() => MedianDistance);
        RaisePropertyChanged(() => StandardDeviation);
        RaisePropertyChanged(() => MinDistance);
        RaisePropertyChanged(() => MaxDistance);
      }
    }

    /// <summary>
    /// Pushes the current results to the display and redraws; the display stays off when there is
    /// no document or no tracked object.
    /// </summary>
    public void Apply()
    {
      Display.Enabled = false;
      if (null == Document)
        return;
      if (0 < Objects.Count)
      {
        CreateHairs();
        Display.Enabled = true;
      }

      RedrawDocument();
    }

    /// <summary>
    /// G9 with the invariant culture gives enough digits for a double to read back the shown value,
    /// independent of the user's locale.
    /// </summary>
    string ToStringMask => "G9";
    public string MinDistanceString
    {
      get => m_min_distance_string;
      // The private string setters are the only place that notifies for the formatted values.
      private set => SetProperty(value, ref m_min_distance_string);
    }
    public double MinDistance
    {
      get => m_min_distance;
      // Each numeric setter stores the value and refreshes its formatted string twin; the same
      // pattern repeats for the statistics below.
      private set
      {
        m_min_distance = value;
        MinDistanceString = m_min_distance.ToString(ToStringMask, CultureInfo.InvariantCulture);
      }
    }

    public string MaxDistanceString
    {
      get => m_max_distance_string;
      private set => SetProperty(value, ref m_max_distance_string);
    }
    public double MaxDistance
    {
      get => m_max_distance;
      private set
      {
        m_max_distance = value;
        MaxDistanceString = m_max_distance.ToString(ToStringMask, CultureInfo.InvariantCulture);
      }
    }

    public string PointCountString
    {
      get => m_point_count_string;
      private set => SetProperty(value, ref m_point_count_string);
    }
    public int PointCount
    {
      get => m_point_count;
      private set
      {
        m_point_count = value;
        PointCountString = m_point_count.ToString();
      }
    }

    public string MeanDistanceString
    {
      get => m_mean_distance_string;
      private set => SetProperty(value, ref m_mean_distance_string);
    }
    public double MeanDistance
    {
      get => m_mean_distance;
      private set
      {
        m_mean_distance = value;
        MeanDistanceString = m_mean_distance.ToString(ToStringMask, CultureInfo.InvariantCulture);
      }
    }

    public string MedianDistanceString
    {
      get => m_median_distance_string;
      private set => SetProperty(value, ref m_median_distance_string);
    }
    public double MedianDistance
    {
      get => m_median_distance;
      private set
      {
        m_median_distance = value;
        MedianDistanceString = m_median_distance.ToString(ToStringMask, CultureInfo.InvariantCulture);
      }
    }

    public string StandardDeviationString
    {
      get => m_standard_deviation_string;
      private set => SetProperty(value, ref m_standard_deviation_string);
    }
    public double StandardDeviation
    {
      get => m_standard_deviation;
      private set
      {
        m_standard_deviation = value;
        StandardDeviationString = m_standard_deviation.ToString(ToStringMask, CultureInfo.InvariantCulture);
      }
    }
    /// <summary>
    /// Goes through the packed ARGB integer to turn an Eto color into a System.Drawing color.
    /// </summary>
    public static System.Drawing.Color ConvertEtoColor(Color etocolor) => System.Drawing.Color.FromArgb(etocolor.ToArgb());
    public static Color ConvertSystemColor(System.Drawing.Color color) => color.ToEto();
    public bool Enabled
    {
      get => m_enabled;
      set
      {
        // SetProperty returns false when the value did not change; only real changes re-notify the
        // five color properties, whose getters depend on Enabled.
        if (!SetProperty(value, ref m_enabled)) return;
        RaisePropertyChanged("GoodColor");
        RaisePropertyChanged("LowColor");
        RaisePropertyChanged("MediumColor");
        RaisePropertyChanged("HighColor");
        RaisePropertyChanged("BadColor");
      }
    }
    void RedrawDocument()
    {
      var doc = Document;
      doc?.Views.Redraw();
    }
    public Color GoodColor
    {
      // While disabled, each color getter returns the system gray-text color so the UI shows
      // grayed swatches; the stored color is kept.
      get => Enabled ? m_good_color : Color.FromArgb(System.Drawing.SystemColors.GrayText.ToArgb());
      set
      {
        // A new color goes to the display, is saved to settings and triggers a redraw, but only
        // when it actually changed.
        if (!SetProperty(value, ref m_good_color)) return;
        Display.SetColor(HairColor.Good, value);
        Command.Settings.SetColor("GoodColor", ConvertEtoColor(value));
        RedrawDocument();
      }
    }

    public Color LowColor
    {
      get => Enabled ? m_low_color : Color.FromArgb(System.Drawing.SystemColors.GrayText.ToArgb());
      set
      {
        if (!SetProperty(value, ref m_low_color)) return;
        Display.SetColor(HairColor.Low, value);
        Command.Settings.SetColor("LowColor", ConvertEtoColor(value));
        RedrawDocument();
      }
    }

    public Color MediumColor
    {
      get => Enabled ? m_medium_color : Color.FromArgb(System.Drawing.SystemColors.GrayText.ToArgb());
      set
      {
        if (!SetProperty(value, ref m_medium_color)) return;
        Display.SetColor(HairColor.Medium, value);
        Command.Settings.SetColor("MediumColor", ConvertEtoColor(value));
        RedrawDocument();
      }
    }

    public Color HighColor
    {
      get => Enabled ? m_high_color : Color.FromArgb(System.Drawing.SystemColors.GrayText.ToArgb());
      set
      {
        if (!SetProperty(value, ref m_high_color)) return;
        Display.SetColor(HairColor.High, value);
        Command.Settings.SetColor("HighColor", ConvertEtoColor(value));
        RedrawDocument();
      }
    }

    public Color BadColor
    {
      get => Enabled ? m_bad_color : Color.FromArgb(System.Drawing.SystemColors.GrayText.ToArgb());
      set
      {
        if (!SetProperty(value, ref m_bad_color)) return;
        Display.SetColor(HairColor.Bad, value);
        Command.Settings.SetColor("BadColor", ConvertEtoColor(value));
        RedrawDocument();
      }
    }

    public bool CreateLines
    {
      get => m_create_lines;
      set => SetProperty(value, ref m_create_lines);
    }

    public bool ShowHair
    {
      get => m_show_hair;
      set => SetProperty(value, ref m_show_hair);
    }

    public bool AutoUpdate
    {
      get => m_auto_update;
      set => SetProperty(value, ref m_auto_update);
    }

    public bool ClearBeforeTest
    {
      get => m_clear_before_test;
      set => SetProperty(value, ref m_clear_before_test);
    }

    /// <summary>
    /// Recomputes on demand. A pending ClearBeforeTest, set when IgnoreDistance changed while auto
    /// update was off, forces a fresh closest-point search once and is then reset.
    /// </summary>
    public void UpdateValues()
    {
      if (ClearBeforeTest)
      {
        ClearBeforeTest = false;
        Hairs.Clear();
        UsedPoints.Clear();
      }
      TestPoints();
      Apply();
    }
    public double HairScale
    {
      get => m_hair_scale;
      set
      {
        SetProperty(value, ref m_hair_scale);
        Command.Settings.SetDouble("HairScale", value);
      }
    }
    public double ProximityAngle
    {
      get => m_proximity_angle;
      set
      {
        // Values below 1 degree are raised to 1 before being stored and saved.
        if (value < 1.0)
          value = 1.0;
        SetProperty(value, ref m_proximity_angle);
        Command.Settings.SetDouble("ProximityAngle", value);
      }
    }

    public void RaiseInvalidProperty()=>RaiseInvalidPropertyValue("RaiseInvalidProperty");

    public int CurveDivisions
    {
      get => m_curve_divisions;
      set
      {
        SetProperty(value, ref m_curve_divisions);
        Command.Settings.SetInteger("CurveDivisions", value);
      }
    }
    public int SurfaceMinPointCount
    {
      get => m_surface_min_point_count;
      set
      {
        SetProperty(value, ref m_surface_min_point_count);
        Command.Settings.SetDouble("SurfaceMinPointCount", value);
      }
    }
    public double GoodDistance
    {
      get => m_good_distance;
      set
      {
        SetProperty(value, ref m_good_distance);
        Command.Settings.SetDouble("GoodDistance", value);
      }
    }
    public double BadDistance
    {
      get => m_bad_distance;
      set
      {
        SetProperty(value, ref m_bad_distance);
        Command.Settings.SetDouble("BadDistance", value);
      }
    }
    public double IgnoreDistance
    {
      get => m_ignore_distance;
      set
      {
        // The old value is captured first so that only an actual change triggers the rerun or the
        // deferred clear.
        var oldvalue = m_ignore_distance;
        SetProperty(value, ref m_ignore_distance);
        Command.Settings.SetDouble("IgnoreDistance", value);
        if (value != oldvalue)
        {
          // With auto update off, the rerun is deferred: UpdateValues will clear the caches and
          // test again later.
          if (false == AutoUpdate)
          {
            ClearBeforeTest = true;
            return;
          }
          // A new ignore distance changes which points are in range of each object, so the
          // closest-point caches are discarded and rebuilt.
          Hairs.Clear();
          UsedPoints.Clear();
          TestPoints();
          Apply();
        }
      }
    }
    /// <summary>
    /// The getter formats the current number; the setter remembers the last raw text and writes
    /// GoodDistance only when the text parses in the current culture. Unparsable text leaves the
    /// distance unchanged.
    /// </summary>
    public string GoodDistanceText
    {
      get => GoodDistance.ToString();
      set
      {
        if (m_GoodDistanceText != value)
        {
          m_GoodDistanceText = value;
          if (double.TryParse(value, out double rc))
            GoodDistance = rc;
        }
      }
    }
    public string BadDistanceText
    {
      get => BadDistance.ToString();
      set
      {
        if (m_BadDistanceText != value)
        {
          m_BadDistanceText = value;
          if (double.TryParse(value, out double rc))
            BadDistance = rc;
        }
      }
    }
    public string IgnoreDistanceText
    {
      get => IgnoreDistance.ToString();
      set
      {
        if (m_IgnoreDistanceText != value)
        {
          m_IgnoreDistanceText = value;
          if (double.TryParse(value, out double rc))
            IgnoreDistance = rc;
        }
      }
    }

    /// <summary>
    /// Returns the layer index for each result band, good, low, mid, high and bad in that order,
    /// and creates any missing layer with the band's current color. AddResultsToDoc reads this
    /// array by casting HairColor to int.
    /// </summary>
    int[] GetLayerIndices(RhinoDoc doc)
    {
      var rc = new int[5];
      var label = Localization.LocalizeString("Point Test (good)", 71);
      // FindName is called twice when the layer exists, once to test and once to read the index.
      var layer_index = (null != doc.Layers.FindName(label)) ? doc.Layers.FindName(label).Index : -1;
      if (-1 == layer_index)
        rc[0] = doc.Layers.Add(label, ConvertEtoColor(GoodColor));
      else
        rc[0] = layer_index;

      var label2 = Localization.LocalizeString("Point Test (low)", 74);
      layer_index = (null != doc.Layers.FindName(label2)) ? doc.Layers.FindName(label2).Index : -1;
      if (-1 == layer_index)
        rc[1] = doc.Layers.Add(label2, ConvertEtoColor(LowColor));
      else
        rc[1] = layer_index;

      var label3 = Localization.LocalizeString("Point Test (mid)", 83);
      layer_index = (null != doc.Layers.FindName(label3)) ? doc.Layers.FindName(label3).Index : -1;
      if (-1 == layer_index)
        rc[2] = doc.Layers.Add(label3, ConvertEtoColor(MediumColor));
      else
        rc[2] = layer_index;

      var label4 = Localization.LocalizeString("Point Test (high)", 84);
      layer_index = (null != doc.Layers.FindName(label4)) ? doc.Layers.FindName(label4).Index : -1;
      if (-1 == layer_index)
        rc[3] = doc.Layers.Add(label4, ConvertEtoColor(HighColor));
      else
        rc[3] = layer_index;

      var label5 = Localization.LocalizeString("Point Test (bad)", 85);
      layer_index = (null != doc.Layers.FindName(label5)) ? doc.Layers.FindName(label5).Index : -1;
      if (-1 == layer_index)
        rc[4] = doc.Layers.Add(label5, ConvertEtoColor(BadColor));
      else
        rc[4] = layer_index;

      return rc;
    }
    /// <summary>
    /// Bakes every drawn hair whose color band is known as a line on its band's layer.
    /// </summary>
    public void AddResultsToDoc(RhinoDoc doc)
    {
      var layers = GetLayerIndices(doc);
      var attribs = new ObjectAttributes();
      var lines = Display.GetHairs(out HairColor[] colors);
      for(var i=0; i<lines.Length; i++)
      {
        var color = colors[i];
        if (HairColor.Unknown == color)
          continue;
        attribs.LayerIndex = layers[(int)color];
        Document.Objects.AddLine(lines[i], attribs);
      }
    }

    /// <summary>
    /// Clears the display and every input, cache and statistic, so the next run starts from an
    /// empty selection.
    /// </summary>
    public void Reset()
    {
      Display.Enabled = false;
      Display.ClearHairs();
      Display.UpdatePointStyle();
      Document?.Views.Redraw();

      InputPoints.Clear();
      CloudInputPoints.Clear();
      UsedPoints.Clear();
      Objects.Clear();
      DistanceAndAngles.Clear();
      Hairs.Clear( );

      PointCount = 0;
      MeanDistance = 0;
      MedianDistance = 0;
      StandardDeviation = 0;

      MinDistance = 0;
      MaxDistance = 0;

      // Raised explicitly because the numeric setters above notify only through their string
      // twins.
      RaisePropertyChanged(() => PointCount);
      RaisePropertyChanged(() => MeanDistance);
      RaisePropertyChanged(() => MedianDistance);
      RaisePropertyChanged(() => StandardDeviation);
      RaisePropertyChanged(() => MinDistance);
      RaisePropertyChanged(() => MaxDistance);
    }
    /// <summary>
    /// Grows a box by the same amount on every side. Example: 0..1 with 0.5 becomes -0.5..1.5, so
    /// points within the ignore distance of the geometry pass the box test.
    /// </summary>
    BoundingBox AdjustBoundingBox(BoundingBox bboxIn, double adjustment)
    {
      var min = bboxIn.Min;
      min.X -= adjustment;
      min.Y -= adjustment;
      min.Z -= adjustment;
      var max = bboxIn.Max;
      max.X += adjustment;
      max.Y += adjustment;
      max.Z += adjustment;
      return new BoundingBox(min, max);
    }
    /// <summary>
    /// Finds, for every tracked object, the closest point of each input point within the ignore
    /// distance, appending matching entries to UsedPoints and Hairs in object order. Geometry types
    /// not listed in the switch contribute nothing.
    /// </summary>
    void GetClosestPoints()
    {
      var nobjs = Objects.Count;
      var nptsToProcess = InputPoints.Count;
      for (var objInd = 0; objInd < nobjs; objInd++)
      {
        var obj = FindObject(Objects[objInd]);
        if (null == obj)
          continue;

        switch (obj.Geometry)
        {
          case Brep brep:
            {
              // The expanded bounding box is a cheap prefilter; only points inside it get an exact
              // closest-point query.
              var bbox = AdjustBoundingBox(brep.GetBoundingBox(true), IgnoreDistance);
              for (var ptInd = 0; ptInd < nptsToProcess; ptInd++)
              {
                if (bbox.Contains(InputPoints[ptInd]))
                {
                  var pog = new PointOnGeometry()
                  {
                    ObjInd = objInd
                  };

                  // The Brep query is limited to IgnoreDistance and records the component index,
                  // surface parameters and normal that EvaluateGeometry later uses.
                  if (brep.ClosestPoint(InputPoints[ptInd], out pog.ClosestPoint, out pog.Ci, out pog.S, out pog.T, IgnoreDistance, out pog.Normal))
                  {
                    UsedPoints.Add(InputPoints[ptInd]);
                    Hairs.Add(pog);
                  }
                }
              }
            }
            break;

          // SubD points are gathered first and queried in one batch; indices maps each result back
          // to its input point.
          case SubD subd:
            {
              var bbox = AdjustBoundingBox(subd.GetBoundingBox(true), IgnoreDistance);
              var indices = new List<int>();
              var pts = new List<Point3d>();
              for (var ptInd = 0; ptInd < nptsToProcess; ptInd++)
              {
                if (bbox.Contains(InputPoints[ptInd]))
                {
                  indices.Add(ptInd);
                  pts.Add(InputPoints[ptInd]);
                }
              }
              if (0 < pts.Count)
              {
                subd.ClosestPoints(pts, out var cps, out var cpParams, IgnoreDistance);
                for (var i = 0; i < indices.Count; i++)
                {
                  // Results that are invalid or have no SubD parameter are treated as out of range
                  // and skipped.
                  if (cps[i].IsValid && cpParams[i].IsSet)
                  {
                    var pog = new PointOnGeometry()
                    {
                      ObjInd = objInd
                    };
                    pog.ClosestPoint = cps[i];
                    pog.Ci = ComponentIndex.Unset;
                    pog.SubDParameter = cpParams[i];
                    // The stored Normal here is just the offset from the foot point to the test
                    // point.
                    pog.Normal = InputPoints[indices[i]] - pog.ClosestPoint;
                    UsedPoints.Add(InputPoints[indices[i]]);
                    Hairs.Add(pog);
                  }
                }
              }
            }
            break;

          case Surface surface:
            {
              var bbox = AdjustBoundingBox(surface.GetBoundingBox(true), IgnoreDistance);
              for (var ptInd = 0; ptInd < nptsToProcess; ptInd++)
              {
                if (bbox.Contains(InputPoints[ptInd]))
                {
                  var pog = new PointOnGeometry()
                  {
                    ObjInd = objInd
                  };
                  // This surface query takes no distance limit, so the ignore distance is checked
                  // explicitly below.
                  surface.ClosestPoint(InputPoints[ptInd], out pog.S, out pog.T);
                  pog.ClosestPoint = surface.PointAt(pog.S, pog.T);
                  pog.Ci = ComponentIndex.Unset;
                  pog.Normal = InputPoints[ptInd] - pog.ClosestPoint;

                  if (IgnoreDistance > InputPoints[ptInd].DistanceTo(pog.ClosestPoint))
                  {
                    UsedPoints.Add(InputPoints[ptInd]);
                    Hairs.Add(pog);
                  }
                }
              }
            }
            break;

          case Curve curve:
            {
              var bbox = AdjustBoundingBox(curve.GetBoundingBox(true), IgnoreDistance);
              for (var ptInd = 0; ptInd < nptsToProcess; ptInd++)
              {
                if (bbox.Contains(InputPoints[ptInd]))
                {
                  var pog = new PointOnGeometry()
                  {
                    ObjInd = objInd
                  };

                  // Only the curve parameter is stored; the point and offset are derived from it.
                  if (curve.ClosestPoint(InputPoints[ptInd], out pog.S, IgnoreDistance))
                  {
                    pog.ClosestPoint = curve.PointAt(pog.S);
                    pog.Ci = ComponentIndex.Unset;
                    pog.Normal = InputPoints[ptInd] - pog.ClosestPoint;
                    UsedPoints.Add(InputPoints[ptInd]);
                    Hairs.Add(pog);
                  }
                }
              }
            }
            break;

          case Mesh mesh:
            {
              var bbox = AdjustBoundingBox(mesh.GetBoundingBox(true), IgnoreDistance);
              for (var ptInd = 0; ptInd < nptsToProcess; ptInd++)
              {
                if (bbox.Contains(InputPoints[ptInd]))
                {
                  var pog = new PointOnGeometry()
                  {
                    ObjInd = objInd
                  };

                  // The mesh query returns -1 when no point lies within the ignore distance.
                  if (-1 != mesh.ClosestPoint(InputPoints[ptInd], out pog.ClosestPoint, out pog.Normal, IgnoreDistance))
                  {
                    UsedPoints.Add(InputPoints[ptInd]);
                    Hairs.Add(pog);
                  }
                }
              }
            }
            break;
        }
      }
    }

    /// <summary>
    /// Builds the band limits used by CreateHairs, with the two middle limits at one and two thirds
    /// between Good and Bad. Example: Good 0.01 and Bad 0.1 give 0.04 and 0.07, and Ignore stays
    /// the outer limit.
    /// </summary>
    double[] GetColorDistances()
    {
      var rc = new double[5];
      rc[(int)Color3Rank.Low] = GoodDistance;
      rc[(int)Color3Rank.High] = BadDistance;
      rc[(int)Color3Rank.Medium1] = (2.0 * rc[(int)Color3Rank.Low] + rc[(int)Color3Rank.High]) / 3.0;
      rc[(int)Color3Rank.Medium2] = (2.0 * rc[(int)Color3Rank.High] + rc[(int)Color3Rank.Low]) / 3.0;
      rc[(int)Color3Rank.Ignored] = IgnoreDistance;
      return rc;
    }
    /// <summary>
    /// Rebuilds the displayed hairs from the cached closest points and DistanceAndAngles; it
    /// assumes TestPoints has already filled DistanceAndAngles in the same order as UsedPoints.
    /// </summary>
    public void CreateHairs()
    {
      if (0 == Hairs.Count || 0 == UsedPoints.Count)
        return;

      Display.ClearHairs();

      var color_dists = GetColorDistances();
      var cos_out_angle = Math.Cos(ProximityAngle * Math.PI / 180.0);
      // Consecutive entries usually belong to the same object, because GetClosestPoints adds them
      // object by object, so the last lookup is reused.
      RhinoObject prev_obj = null;
      var prev_id = Guid.Empty;

      for (var i = 0; i < UsedPoints.Count; i++)
      {
        var pog = Hairs[i];
        if( null == pog || pog.ObjInd < 0 )
          continue;

        Point3d cp;
        Vector3d tan;
        int iDim;
        Point3d basePoint = Point3d.Unset;
        RhinoObject ro = null;
        var id = Objects[pog.ObjInd];
        if ((null != prev_obj) && (id == prev_id))
          ro = prev_obj;
        else
        {
          ro = FindObject(id);
          prev_obj = ro;
          prev_id = id;
        }

        // The test point is passed as base point only when no component index was recorded; Brep
        // edges and vertices get an unset base point here.
        if (EvaluateGeometry(out cp, out tan, out iDim, ro, pog, ((ComponentIndexType.InvalidType == pog.Ci.ComponentIndexType) ? UsedPoints[i] : basePoint)))
        {
          // Only the foot point and the success flag are used; the direction is replaced by the
          // offset toward the test point.
          tan = UsedPoints[i] - cp;
          // Hairs are drawn exaggerated: a distance of 0.02 with HairScale 10 gives a hair 0.2
          // long, starting at the geometry and pointing at the test point.
          var elevation = HairScale * tan.Length;
          tan.Unitize();
          var hair = tan * elevation;
          var p = hair + cp;
          // Pairs outside the proximity angle draw nothing, matching their exclusion from the
          // statistics.
          if (DistanceAndAngles[i].Angle >= cos_out_angle)
          {
            var col = HairColor.Unknown;
            // Bands are checked from nearest to farthest. With the 0.01/0.04/0.07/0.1/1.0 example:
            // 0.005 is Good, 0.05 Medium and 0.5 Bad, while 1.0 or more stays Unknown and draws
            // nothing.
            if (DistanceAndAngles[i].Dist <= color_dists[(int)Color3Rank.Low])
              col = HairColor.Good;
            else if (DistanceAndAngles[i].Dist < color_dists[(int)Color3Rank.Medium1])
              col = HairColor.Low;
            else if (DistanceAndAngles[i].Dist < color_dists[(int)Color3Rank.Medium2])
              col = HairColor.Medium;
            else if (DistanceAndAngles[i].Dist < color_dists[(int)Color3Rank.High])
              col = HairColor.High;
            else if (DistanceAndAngles[i].Dist < color_dists[(int)Color3Rank.Ignored])
              col = HairColor.Bad;

            if (col != HairColor.Unknown)
            {
              var is_cloud_point = CloudInputPoints.Contains(UsedPoints[i]);
              // Draws either the full hair line or only the test point, in the band color.
              if (ShowHair)
                Display.AddHair(new Line(cp, p), UsedPoints[i], col, is_cloud_point);
              else
                Display.AddPoint(UsedPoints[i], col, is_cloud_point);
            }
          }
        }
      }
    }
    /// <summary>
    /// Re-evaluates a stored closest-point record on the object's current geometry, returning the
    /// foot point, a direction and the dimension (1 for curves, 2 for surfaces, meshes and SubDs, 0
    /// for point clouds). Returns false for a missing object or record, or for an unhandled
    /// geometry type.
    /// </summary>
    static bool EvaluateGeometry(out Point3d cp, out Vector3d tan, out int dimension, RhinoObject obj, PointOnGeometry closest, Point3d basePoint)
    {
      cp = Point3d.Unset;
      tan = Vector3d.Unset;
      dimension = 0;
      if ((null == obj) || (null == closest))
        return false;

      var ci = closest.Ci;
      var s = closest.S;
      var t = closest.T;

      if (obj.Geometry is Surface surface)
      {
        cp = surface.PointAt(s, t);
        tan = surface.NormalAt(s, t);
        dimension = 2;
        return true;
      }

      if (obj.Geometry is Brep brep)
      {
        switch (ci.ComponentIndexType)
        {
          case ComponentIndexType.BrepFace:
            {
              // A component index outside the face list makes the evaluation fail instead of
              // throwing.
              if (0 > ci.Index || brep.Faces.Count <= ci.Index)
                return false;
              var face = brep.Faces[ci.Index];
              if (null == face)
                return false;
              cp = face.PointAt(s, t);
              tan = face.NormalAt(s, t);
              dimension = 2;
            }
            break;

          case ComponentIndexType.BrepEdge:
            {
              if (0 > ci.Index || brep.Edges.Count <= ci.Index)
                return false;
              var edge = brep.Edges[ci.Index];
              if (null == edge)
                return false;
              cp = edge.PointAt(s);
              // Starts as the zero vector, so without a base point every dot product is 0 and the
              // last normal tested wins because of the >= comparison.
              Vector3d tempDir = new Vector3d(0.0, 0.0, 0.0);
              if (Point3d.Unset != basePoint)
              {
                tempDir = basePoint - cp;
                tempDir.Unitize();
              }

              var max_surface_dot = 0.0;
              // Among the faces meeting at the edge, picks the surface normal most aligned, in
              // either sense, with the direction from the edge point toward the base point.
              foreach (var ti in edge.TrimIndices())
              {
                if (brep.Trims[ti].GetTrimParameter(s, out var trim_s))
                {
                  var trim = brep.Trims[ti];
                  var trim_pt = trim.PointAt(trim_s);
                  var surf_normal = brep.Surfaces[trim.Face.SurfaceIndex].NormalAt(trim_pt[0], trim_pt[1]);
                  var tempDot = Math.Abs(surf_normal * tempDir);
                  if (tempDot >= max_surface_dot)
                  {
                    max_surface_dot = tempDot;
                    tan = surf_normal;
                  }
                }
              }
              dimension = 2;
            }
            break;

          case ComponentIndexType.BrepVertex:
            {
              var vertex = brep.Vertices[ci.Index];
              cp = vertex.Location;
              Vector3d tempDir = new Vector3d(0.0, 0.0, 0.0);
              if (Point3d.Unset != basePoint)
              {
                tempDir = basePoint - cp;
                tempDir.Unitize();
              }

              var max_surface_dot = 0.0;
              foreach (var ei in vertex.EdgeIndices())
              {
                var edge = brep.Edges[ei];
                // Selects the trim end at this vertex: 0 when the edge starts here and 1
                // otherwise, flipped for each reversed trim.
                var vertind = (edge.StartVertex != vertex) ? 1 : 0;

                foreach (var ti in edge.TrimIndices())
                {
                  var trim = brep.Trims[ti];
                  if (trim.IsReversed())
                    vertind = 1 - vertind;

                  // The 2D trim point at that end gives the surface parameters at which the face
                  // normal is taken.
                  var trim_s = (1 == vertind) ? trim.Domain[1] : trim.Domain[0];
                  var trim_pt = trim.PointAt(trim_s);
                  var surf_normal = brep.Surfaces[trim.Face.SurfaceIndex].NormalAt(trim_pt[0], trim_pt[1]);

                  var tempDot = Math.Abs(surf_normal * tempDir);
                  if (tempDot >= max_surface_dot)
                  {
                    max_surface_dot = tempDot;
                    tan = surf_normal;
                  }
                }
              }
              dimension = 2;
            }
            break;
        }
        return true;
      }

      if (obj.Geometry is SubD subd)
      {
        // An unset SubD parameter means there is nothing to evaluate.
        if (!closest.SubDParameter.IsSet)
          return false;
        if (!subd.Evaluate(closest.SubDParameter, out cp, out tan))
        {
          if (!subd.Evaluate(closest.SubDParameter, out cp))
            return false;
          // When the normal cannot be evaluated, the direction from the foot point to the base
          // point is used instead, or Unset when that cannot be unitized.
          tan = basePoint.IsValid ? (basePoint - cp) : Vector3d.Unset;
          if (!tan.Unitize())
          {
            tan = Vector3d.Unset;
          }
        }
        dimension = 2;
        return true;
      }

      if (obj.Geometry is Curve curve)
      {
        cp = curve.PointAt(s);
        tan = curve.TangentAt(s);
        dimension = 1;
        return true;
      }

      if (obj.Geometry is PointCloud pointCloud)
      {
        var idx = ci.Index;
        // The point index comes from the component index.
        cp = pointCloud[idx].Location;
        dimension = 0;
        return true;
      }

      if (obj.Geometry is Mesh mesh)
      {
        // Meshes store no parameters, so the closest point and normal are searched again from the
        // base point.
        mesh.ClosestPoint(basePoint, out cp, out tan, 0.0);
        tan.Unitize();
        dimension = 2;
        return true;
      }
      return false;
    }
    /// <summary>
    /// Ends a test run: hides the display and, unless cancelled, optionally bakes the result lines
    /// inside one undo record and prints the statistics.
    /// </summary>
    public void Finish(bool bCancelled, [System.Runtime.CompilerServices.CallerMemberName] string caller = null)
    {
      Display.Enabled = false;
      Document?.Views.Redraw();
      if (!bCancelled && Document is RhinoDoc doc)
      {
        // Wrapping the additions in one undo record lets a single undo remove all baked lines.
        using (new RhinoDocUndoRecord(doc, Localization.LocalizeString("Point Deviation", 2615)))
        {
          if (CreateLines)
          {
            AddResultsToDoc(doc);
          }
        }
        PrintResults();
      }
      Document?.Views.Redraw();
    }
    /// <summary>
    /// Builds the localized statistics report; the total counts every input point, while the
    /// evaluated count includes only points that passed the distance and angle tests.
    /// </summary>
    public string FormatResults()
    {
      return string.Empty +
        Localization.LocalizeString("Point test statistics:\n\n", 212) +
        string.Format(Localization.LocalizeString("Total points: {0}\n", 213), InputPoints.Count) +
        string.Format(Localization.LocalizeString("Evaluated points: {0}\n", 214), PointCount) +
        string.Format(Localization.LocalizeString("Average distance: {0}\n", 215), DoubleToString(MeanDistance)) +
        string.Format(Localization.LocalizeString("Median distance: {0}\n", 216), DoubleToString(MedianDistance)) +
        string.Format(Localization.LocalizeString("Standard deviation: {0}\n", 217), DoubleToString(StandardDeviation)) +
        string.Format(Localization.LocalizeString("Maximum distance: {0}\n", 218), DoubleToString(MaxDistance)) +
        string.Format(Localization.LocalizeString("Minimum distance: {0}\n", 3199), DoubleToString(MinDistance));
    }
    public void PrintResults()
    {
      // Nothing is printed when no point was within reach of any object.
      if (0 >= UsedPoints.Count)
        return;
      RhinoApp.WriteLine(FormatResults());
    }

    /// <summary>
    /// Orders pairs so that those above the angle cutoff come first by ascending distance, and
    /// treats all others as equal; null pairs sort before everything else.
    /// </summary>
    class DistAngleComparer : IComparer<DistAnglePair>
    {
      readonly double m_cos_out_angle;
      public DistAngleComparer(double cosOutAngle) => m_cos_out_angle = cosOutAngle;
      public int Compare(DistAnglePair x, DistAnglePair y)
      {
        if (x == null)
        {
          return y == null ? 0 : -1;
        }
        if (y == null)
          return 1;

        if (x.Angle > m_cos_out_angle && y.Angle > m_cos_out_angle)
        {
          if (x.Dist < y.Dist)
            return -1;
          if( x.Dist > y.Dist )
            return 1;
          return 0;
        }
        if( x.Angle > m_cos_out_angle)
          return -1;
        if( y.Angle > m_cos_out_angle)
          return 1;
        return 0;
      }
    }
    /// <summary>
    /// Report values use seven significant digits in the invariant culture, fewer than the G9 shown
    /// in the panel.
    /// </summary>
    static string DoubleToString(double d)=> d.ToString("G7", CultureInfo.InvariantCulture);
  }
}
