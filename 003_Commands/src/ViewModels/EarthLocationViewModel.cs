using System;
using Rhino.UI;

namespace Commands.ViewModels
{
  /// <summary>
  /// Data behind the Location page of the document properties: the north angle, latitude and
  /// longitude of the document's location settings (the back end the host hands over). Edits stay
  /// here until OnApply writes them back.
  /// </summary>
  class EarthLocationViewModel : ViewModel
  {
    readonly IntPtr m_back_end;
    double m_north, m_latitude, m_longitude;

    public EarthLocationViewModel(IntPtr locationBackEnd)
    {
      m_back_end = locationBackEnd;
      Load();
    }

    Rhino.Render.Sun Location => UnsafeNativeMethods.RdkRhinoOptionsLocationBackEnd_Sun(m_back_end);

    /// <summary>Degrees, 0 to 360.</summary>
    public double North
    {
      get => m_north;
      set => SetProperty(value, ref m_north);
    }

    /// <summary>Degrees, -90 (south) to 90 (north).</summary>
    public double Latitude
    {
      get => m_latitude;
      set => SetProperty(value, ref m_latitude);
    }

    /// <summary>Degrees, -180 (west) to 180 (east).</summary>
    public double Longitude
    {
      get => m_longitude;
      set => SetProperty(value, ref m_longitude);
    }

    /// <summary>The page shows the document's values again each time it is activated.</summary>
    public void OnActivate(bool active)
    {
      if (active)
        Load();
    }

    public void OnApply()
    {
      var location = Location;
      if (location == null)
        return;
      location.North = North;
      location.Latitude = Latitude;
      location.Longitude = Longitude;
    }

    void Load()
    {
      var location = Location;
      if (location == null)
        return;
      North = location.North;
      Latitude = location.Latitude;
      Longitude = location.Longitude;
    }
  }
}
