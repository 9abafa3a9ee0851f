// Stand-in for the host's sun: a position set by hand or computed from place and time.
using System;

namespace Rhino.Render
{
  public class Sun : IDisposable
  {
    public enum Accuracies { Minimum = 0, Maximum = 1 }

    double m_altitude = 45, m_azimuth = 135;
    DateTime m_local = new DateTime(2000, 6, 21, 12, 0, 0, DateTimeKind.Unspecified);

    public Sun() { }
    /// <summary>Raised when the sun of a document changes.</summary>
    public static event EventHandler<RenderPropertyChangedEvent> Changed;

    /// <summary>
    /// The place of this computer. No location service is reachable here: answers false with
    /// latitude and longitude 0.
    /// </summary>
    public static bool Here(out double latitude, out double longitude)
    {
      latitude = 0; longitude = 0;
      return false;
    }

    public bool Enabled { get; set; }
    public bool ManualControlOn { get; set; }
    public Accuracies Accuracy { get; set; }
    public double Latitude { get; set; }
    public double Longitude { get; set; }
    /// <summary>The angle of north, degrees counter-clockwise from the world Y axis.</summary>
    public double North { get; set; } = 90;
    public double TimeZone { get; set; }
    public bool DaylightSavingOn { get; set; }
    public int DaylightSavingMinutes { get; set; } = 60;
    public double Intensity { get; set; } = 1.0;

    /// <summary>Degrees above the horizon; computed from place and time unless manual control is on.</summary>
    public double Altitude
    {
      get { if (!ManualControlOn) Compute(); return m_altitude; }
      set { m_altitude = value; }
    }
    /// <summary>Degrees clockwise from north; computed from place and time unless manual control is on.</summary>
    public double Azimuth
    {
      get { if (!ManualControlOn) Compute(); return m_azimuth; }
      set { m_azimuth = value; }
    }

    /// <summary>The local date and time of the sun position.</summary>
    public DateTime DateTime { get { return GetDateTime(DateTimeKind.Local); } set { SetDateTime(value, value.Kind == DateTimeKind.Utc ? DateTimeKind.Utc : DateTimeKind.Local); } }
    public DateTime GetDateTime(DateTimeKind kind)
    {
      if (kind == DateTimeKind.Utc) return DateTime.SpecifyKind(m_local.AddHours(-(TimeZone + (DaylightSavingOn ? DaylightSavingMinutes / 60.0 : 0))), DateTimeKind.Utc);
      return DateTime.SpecifyKind(m_local, kind);
    }
    public void SetDateTime(DateTime time, DateTimeKind kind)
    {
      m_local = kind == DateTimeKind.Utc ? time.AddHours(TimeZone + (DaylightSavingOn ? DaylightSavingMinutes / 60.0 : 0)) : time;
      m_local = DateTime.SpecifyKind(m_local, DateTimeKind.Unspecified);
    }
    public bool SetPosition(DateTime when, double latitudeDegrees, double longitudeDegrees)
    {
      Latitude = latitudeDegrees; Longitude = longitudeDegrees;
      SetDateTime(when, when.Kind == DateTimeKind.Utc ? DateTimeKind.Utc : DateTimeKind.Local);
      return true;
    }
    /// <summary>Sets the azimuth and altitude for the UTC time and place without changing the sun's other settings.</summary>
    public bool SetPositionOnly(DateTime utc, double longitudeDegrees, double latitudeDegrees)
    {
      Position(utc, latitudeDegrees, longitudeDegrees, out m_altitude, out m_azimuth);
      return true;
    }

    void Compute()
    {
      Position(GetDateTime(DateTimeKind.Utc), Latitude, Longitude, out m_altitude, out m_azimuth);
    }

    /// <summary>Solar position from the NOAA approximations (degrees).</summary>
    static void Position(DateTime utc, double latitude, double longitude, out double altitude, out double azimuth)
    {
      double jd = utc.ToOADate() + 2415018.5;
      double t = (jd - 2451545.0) / 36525.0;
      double l0 = (280.46646 + t * (36000.76983 + t * 0.0003032)) % 360;
      double m = 357.52911 + t * (35999.05029 - 0.0001537 * t);
      double e = 0.016708634 - t * (0.000042037 + 0.0000001267 * t);
      double mr = m * Math.PI / 180;
      double c = Math.Sin(mr) * (1.914602 - t * (0.004817 + 0.000014 * t)) + Math.Sin(2 * mr) * (0.019993 - 0.000101 * t) + Math.Sin(3 * mr) * 0.000289;
      double trueLong = l0 + c;
      double omega = 125.04 - 1934.136 * t;
      double lambda = (trueLong - 0.00569 - 0.00478 * Math.Sin(omega * Math.PI / 180)) * Math.PI / 180;
      double eps0 = 23 + (26 + (21.448 - t * (46.815 + t * (0.00059 - t * 0.001813))) / 60) / 60;
      double eps = (eps0 + 0.00256 * Math.Cos(omega * Math.PI / 180)) * Math.PI / 180;
      double decl = Math.Asin(Math.Sin(eps) * Math.Sin(lambda));
      double y = Math.Tan(eps / 2); y *= y;
      double l0r = l0 * Math.PI / 180;
      double eqTime = 4 * 180 / Math.PI * (y * Math.Sin(2 * l0r) - 2 * e * Math.Sin(mr) + 4 * e * y * Math.Sin(mr) * Math.Cos(2 * l0r) - 0.5 * y * y * Math.Sin(4 * l0r) - 1.25 * e * e * Math.Sin(2 * mr));
      double minutes = utc.Hour * 60 + utc.Minute + utc.Second / 60.0;
      double trueSolar = (minutes + eqTime + 4 * longitude) % 1440; if (trueSolar < 0) trueSolar += 1440;
      double hourAngle = (trueSolar / 4 < 0 ? trueSolar / 4 + 180 : trueSolar / 4 - 180) * Math.PI / 180;
      double lat = latitude * Math.PI / 180;
      double cosZen = Math.Sin(lat) * Math.Sin(decl) + Math.Cos(lat) * Math.Cos(decl) * Math.Cos(hourAngle);
      cosZen = Math.Max(-1, Math.Min(1, cosZen));
      double zenith = Math.Acos(cosZen);
      altitude = 90 - zenith * 180 / Math.PI;
      double az = Math.Atan2(Math.Sin(hourAngle), Math.Cos(hourAngle) * Math.Sin(lat) - Math.Tan(decl) * Math.Cos(lat)) * 180 / Math.PI + 180;
      azimuth = (az % 360 + 360) % 360;
    }

    /// <summary>The direction the sunlight travels, in world coordinates.</summary>
    public Geometry.Vector3d Vector
    {
      set
      {
        var toSun = -value;
        if (!toSun.Unitize()) return;
        double north = North * Math.PI / 180;
        double heading = Math.Atan2(toSun.Y, toSun.X);
        m_altitude = Math.Asin(Math.Max(-1, Math.Min(1, toSun.Z))) * 180 / Math.PI;
        m_azimuth = (((north - heading) * 180 / Math.PI) % 360 + 360) % 360;
        ManualControlOn = true;
      }
      get
      {
        double alt = Altitude * Math.PI / 180, az = Azimuth * Math.PI / 180, north = North * Math.PI / 180;
        // Towards the sun: north is at angle 'north' from world X; azimuth turns clockwise from north.
        double heading = north - az;
        var toSun = new Geometry.Vector3d(Math.Cos(alt) * Math.Cos(heading), Math.Cos(alt) * Math.Sin(heading), Math.Sin(alt));
        return -toSun;
      }
    }
    /// <summary>The sun as a directional light.</summary>
    public Geometry.Light Light
    {
      get
      {
        var l = new Geometry.Light { LightStyle = Geometry.LightStyle.WorldDirectional, Direction = Vector, Intensity = Intensity, IsEnabled = Enabled, Name = "Sun" };
        l.IsSunLight = true;
        return l;
      }
    }
    public void Dispose() { }
  }
}
