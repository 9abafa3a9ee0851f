/*
 * Adds a "Location" page to the document properties dialog and offers the same settings at the
 * command line. The page keeps only the document's runtime serial number and builds its
 * EarthLocationPanel the first time PageControl is read. Activation and apply calls are forwarded
 * to that panel, and they do nothing until it exists. RunScript loops on a prompt with North,
 * Latitude, Longitude and Here options, writes each choice into a view model, and commits only
 * when the user presses Enter.
 */
using System.Collections.Generic;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Input.Custom;
using Rhino.Render;
using Rhino.Resources;
using Rhino.UI;
using Rhino.UI.Controls;
using Result = Rhino.Commands.Result;

namespace Commands.UI
{
  class EarthLocationOptionsDialogPage : OptionsDialogPage
  {
    /// <summary>
    /// The document is identified by its runtime serial number, and the panel is built from that
    /// value.
    /// </summary>
    private readonly uint m_doc_sn;
    private EarthLocationPanel m_earth_location_panel;

    internal static void DocumentPropertiesDialogPages(RhinoDoc doc, List<OptionsDialogPage> pages)
    {
      pages.Add(new EarthLocationOptionsDialogPage(doc));
    }

    private EarthLocationOptionsDialogPage(RhinoDoc doc)
      : base(Localization.LocalizeString("Location", 1066))
    {
      m_doc_sn = doc.RuntimeSerialNumber;
    }

    public override string LocalPageTitle
    {
      get { return Localization.LocalizeString("Location", this, 1110); }
    }

    public override object PageControl
    {
      get
      {
        // The panel is built once and the same instance is returned on every later read.
        if (m_earth_location_panel != null)
          return m_earth_location_panel;

        m_earth_location_panel = new EarthLocationPanel(m_doc_sn);
        return m_earth_location_panel;
      }
    }

    public override void OnHelp()
    {
      RhinoHelp.Show("documentproperties/location.htm");
    }

    public override System.Drawing.Image PageImage
    {
      get
      {
        return Rhino.Resources.Assets.Rhino.SystemDrawing.Bitmaps.TryGet(ResourceIds.Svg_addCurrentLocationSvg, new System.Drawing.Size(128, 128));
      }
    }

    public override bool OnActivate(bool active)
    {
      // If PageControl has not been read yet, the panel is null, so activation does nothing but
      // still reports true.
      m_earth_location_panel?.ElViewModel?.OnActivate(active);
      m_earth_location_panel?.DataBinding();
      return true;
    }

    public override bool OnApply()
    {
      m_earth_location_panel?.OnApply();
      return true;
    }

    public override Result RunScript(RhinoDoc doc, RunMode mode)
    {
      // The view model wraps a location back end created for this document and is used only by
      // this prompt loop.
      global::Commands.ViewModels.EarthLocationViewModel vm = new global::Commands.ViewModels.EarthLocationViewModel(UnsafeNativeMethods.RdkInitializeRhinoOptionsLocationBackEnd(doc.RuntimeSerialNumber, 0));
      while (true)
      {
        // The prompt and its options are rebuilt on every pass, so each option's shown default is
        // the value set on the previous pass.
        GetString gs = new GetString();
        gs.SetCommandPrompt(Localization.LocalizeString("Location", 660));
        gs.AcceptUndo(false);
        gs.AcceptNothing(true);
        // The option bounds are North 0 to 360, latitude -90 to 90 and longitude -180 to 180.
        var north = new OptionDouble(vm.North, 0.0, 360.0);
        int optionIndex_north = gs.AddOptionDouble(Localization.LocalizeCommandOptionName("North", 2460), ref north);
        var latitude = new OptionDouble(vm.Latitude, -90.0, 90.0);
        int optionIndex_latitude = gs.AddOptionDouble(Localization.LocalizeCommandOptionName("Latitude", 2461), ref latitude);
        var longitude = new OptionDouble(vm.Longitude, -180.0, 180.0);
        int optionIndex_longitude = gs.AddOptionDouble(Localization.LocalizeCommandOptionName("Longitude", 2462), ref longitude);
        int here_option_index = gs.AddOption(Localization.LocalizeCommandOptionName("Here", 2463));
        Rhino.Input.GetResult res = gs.Get();
        if (res == Rhino.Input.GetResult.Cancel)
          return Result.Cancel;
        // Only an empty Enter calls vm.OnApply. Cancel returns without applying, so values changed
        // during this run are not committed by this method.
        if (res == Rhino.Input.GetResult.Nothing)
        {
          vm.OnApply();
          return Result.Success;
        }
        if (res == Rhino.Input.GetResult.Option)
        {
          CommandLineOption option = gs.Option();
          if (optionIndex_north == option.Index)
            vm.North = north.CurrentValue;
          else if (optionIndex_latitude == option.Index)
            vm.Latitude = latitude.CurrentValue;
          else if (optionIndex_longitude == option.Index)
            vm.Longitude = longitude.CurrentValue;
          else if (here_option_index == option.Index)
          {
            double latitude1, longitude1;
            // Sun.Here fills the latitude and longitude that are copied into the view model below.
            Sun.Here(out latitude1, out longitude1);
            vm.Longitude = longitude1;
            vm.Latitude = latitude1;
          }
        }
      }
    }
  }
}
