using Commands.ViewModels;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Render;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.UI
{
  /// <summary>
  /// Content of the Location page of the document properties: north angle, latitude and longitude
  /// of the document, and a button that takes latitude and longitude from this computer's place.
  /// </summary>
  class EarthLocationPanel : Panel
  {
    public EarthLocationPanel(uint documentSerialNumber)
    {
      ElViewModel = new EarthLocationViewModel(UnsafeNativeMethods.RdkInitializeRhinoOptionsLocationBackEnd(documentSerialNumber, 0));

      var north = NewAngleControl(0.0, 360.0);
      north.ValueBinding.BindDataContext((EarthLocationViewModel m) => m.North);
      var latitude = NewAngleControl(-90.0, 90.0);
      latitude.ValueBinding.BindDataContext((EarthLocationViewModel m) => m.Latitude);
      var longitude = NewAngleControl(-180.0, 180.0);
      longitude.ValueBinding.BindDataContext((EarthLocationViewModel m) => m.Longitude);

      var here = new Button { Text = Localization.LocalizeString("Here", 2463) };
      // Here replaces latitude and longitude together; north is left unchanged.
      here.Click += (sender, e) =>
      {
        Sun.Here(out double hereLatitude, out double hereLongitude);
        ElViewModel.Latitude = hereLatitude;
        ElViewModel.Longitude = hereLongitude;
      };

      Padding = new Padding(8);
      Content = new TableLayout
      {
        Spacing = new Size(8, 4),
        Rows =
        {
          new TableRow(new Label { Text = Localization.LocalizeString("North", 2460) }, north),
          new TableRow(new Label { Text = Localization.LocalizeString("Latitude", 2461) }, latitude),
          new TableRow(new Label { Text = Localization.LocalizeString("Longitude", 2462) }, longitude),
          new TableRow(null, here),
          null
        }
      };

      DataBinding();
    }

    public EarthLocationViewModel ElViewModel { get; }

    /// <summary>Binds the controls to the view model again, so they show its current values.</summary>
    public void DataBinding()
    {
      DataContext = null;
      DataContext = ElViewModel;
    }

    public void OnApply()
    {
      ElViewModel.OnApply();
    }

    static NumericUpDownWithUnitParsing NewAngleControl(double min, double max)
    {
      return new NumericUpDownWithUnitParsing { DecimalPlaces = 4, Increment = 1.0, MinValue = min, MaxValue = max, Width = 100 };
    }
  }
}
