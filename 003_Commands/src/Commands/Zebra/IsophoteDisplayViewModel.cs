/*
 * View model that holds isophote display settings in an IsoDrawEffect and pushes them to the
 * native display code whenever one changes. Every property setter follows the same pattern: skip
 * the update if the value is unchanged (doubles and 3D values are compared within CompareEpsilon),
 * store it, raise a change notification, then call UpdateDisplayMode. UpdateDisplayMode sends all
 * settings in one native call and redraws the document views. EnableRedraw lets callers suspend
 * those redraws while setting many values, then redraw once when it is turned back on.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.UI;
using Rhino.UI.Controls;

#pragma warning disable 612

namespace Commands.Commands.Zebra
{
  class IsophoteDisplayViewModel : ViewModel
  {
    Rhino.RhinoDoc _doc;
    /// <summary>
    /// All getters read from this object, so it is the only copy of the settings this class keeps.
    /// </summary>
    IsoDrawEffect _settings = new IsoDrawEffect();
    bool _redrawEnabled = true;

    public IsophoteDisplayViewModel(Rhino.RhinoDoc doc)
    {
      _doc = doc;
      // Direction starts along world +X; the other settings keep whatever defaults IsoDrawEffect
      // gives them.
      _settings.Direction = new Vector3d(1.0, 0.0, 0.0);
    }

    /// <summary>
    /// Turning redraw off does not stop UpdateDisplayMode from sending settings to native code; it
    /// only skips the view redraw, and turning it back on redraws once.
    /// </summary>
    public void EnableRedraw(bool on)
    {
      _redrawEnabled = on;
      if (_redrawEnabled)
        _doc.Views.Redraw();
    }

    public int SelectedModeIndex
    {
      get { return (int)_settings.DrawMode; }
      set
      {
        if (SelectedModeIndex != value)
        {
          // The index is cast through byte, so only its low 8 bits reach the enum; for example, 1
          // stays 1, but 257 also becomes 1.
          _settings.DrawMode = (IsoDrawMode)((byte)value);
          RaisePropertyChanged();
          UpdateDisplayMode();
        }
      }
    }

    public IsoDrawMode DrawMode => _settings.DrawMode;

    public void SetDrawMode(IsoDrawMode mode)
    {
      SelectedModeIndex = (int)mode;
    }
    

    public int BandCount
    {
      get { return _settings.Frequency; }
      set
      {
        if (BandCount != value)
        {
          _settings.Frequency = value;
          RaisePropertyChanged();
          UpdateDisplayMode();
        }
      }
    }

    public double GapSize
    {
      get { return _settings.GapSize; }
      set
      {
        // Doubles are compared within CompareEpsilon, so a change smaller than that is ignored and
        // triggers no notice or update.
        if (!RhinoMath.EpsilonEquals(value, GapSize, CompareEpsilon))
        {
          _settings.GapSize = value;
          RaisePropertyChanged();
          UpdateDisplayMode();
        }
      }
    }

    public double Falloff
    {
      get { return _settings.Falloff; }
      set
      {
        if (!RhinoMath.EpsilonEquals(value, Falloff, CompareEpsilon))
        {
          _settings.Falloff = value;
          RaisePropertyChanged();
          UpdateDisplayMode();
        }
      }
    }

    public double RotationDegrees
    {
      get { return RhinoMath.ToDegrees(_settings.RotationRadians); }
      set
      {
        if (!RhinoMath.EpsilonEquals(value, RotationDegrees, CompareEpsilon))
        {
          // The rotation is stored in radians; for example, 90 degrees is stored as about 1.5708
          // and read back as 90 through the getter.
          _settings.RotationRadians = RhinoMath.ToRadians(value);
          RaisePropertyChanged();
          UpdateDisplayMode();
        }
      }
    }

    /// <summary>
    /// Fills the ten color slots from the array and sets missing slots to black. For example, three
    /// colors set Color0 to Color2, Color3 to Color9 become black, and UsedColorCount becomes 3.
    /// Each assignment that changes a slot sends an update of its own.
    /// </summary>
    public void SetBandColors(Eto.Drawing.Color[] colors)
    {
      int num_colors = colors.Length;
      Color0 = (num_colors > 0) ? colors[0] : Eto.Drawing.Colors.Black;
      Color1 = (num_colors > 1) ? colors[1] : Eto.Drawing.Colors.Black;
      Color2 = (num_colors > 2) ? colors[2] : Eto.Drawing.Colors.Black;
      Color3 = (num_colors > 3) ? colors[3] : Eto.Drawing.Colors.Black;
      Color4 = (num_colors > 4) ? colors[4] : Eto.Drawing.Colors.Black;
      Color5 = (num_colors > 5) ? colors[5] : Eto.Drawing.Colors.Black;
      Color6 = (num_colors > 6) ? colors[6] : Eto.Drawing.Colors.Black;
      Color7 = (num_colors > 7) ? colors[7] : Eto.Drawing.Colors.Black;
      Color8 = (num_colors > 8) ? colors[8] : Eto.Drawing.Colors.Black;
      Color9 = (num_colors > 9) ? colors[9] : Eto.Drawing.Colors.Black;
      UsedColorCount = num_colors;
    }

    public int UsedColorCount
    {
      get { return _settings.UsedBandColorCount; }
      set
      {
        if (UsedColorCount != value)
        {
          _settings.UsedBandColorCount = value;
          RaisePropertyChanged();
          UpdateDisplayMode();
        }
      }
    }

    Eto.Drawing.Color GetBandColor(int which)
    {
      return _settings.GetBandColor(which).ToEto();
    }

    /// <summary>
    /// CallerMemberName supplies the calling property's name, so setting Color3 raises a change
    /// notice for "Color3" rather than for this method's name.
    /// </summary>
    void SetBandColor(int which, Eto.Drawing.Color color, [System.Runtime.CompilerServices.CallerMemberName]string propertyName=null)
    {
      if (GetBandColor(which) == color)
        return;
      _settings.SetBandColor(which, color.ToSystemDrawing());
      RaisePropertyChanged(propertyName);
      UpdateDisplayMode();
    }

    public Eto.Drawing.Color Color0
    {
      get { return GetBandColor(0); }
      set { SetBandColor(0, value); }
    }

    public Eto.Drawing.Color Color1
    {
      get { return GetBandColor(1); }
      set { SetBandColor(1, value); }
    }

    public Eto.Drawing.Color Color2
    {
      get { return GetBandColor(2); }
      set { SetBandColor(2, value); }
    }

    public Eto.Drawing.Color Color3
    {
      get { return GetBandColor(3); }
      set { SetBandColor(3, value); }
    }

    public Eto.Drawing.Color Color4
    {
      get { return GetBandColor(4); }
      set { SetBandColor(4, value); }
    }

    public Eto.Drawing.Color Color5
    {
      get { return GetBandColor(5); }
      set { SetBandColor(5, value); }
    }

    public Eto.Drawing.Color Color6
    {
      get { return GetBandColor(6); }
      set { SetBandColor(6, value); }
    }

    public Eto.Drawing.Color Color7
    {
      get { return GetBandColor(7); }
      set { SetBandColor(7, value); }
    }

    public Eto.Drawing.Color Color8
    {
      get { return GetBandColor(8); }
      set { SetBandColor(8, value); }
    }

    public Eto.Drawing.Color Color9
    {
      get { return GetBandColor(9); }
      set { SetBandColor(9, value); }
    }

    public Eto.Drawing.Color ColorGap
    {
      get { return _settings.GapColor.ToEto(); }
      set
      {
        if (ColorGap != value)
        {
          _settings.GapColor = value.ToSystemDrawing();
          RaisePropertyChanged();
          UpdateDisplayMode();
        }
      }
    }

    public bool DiscardGap
    {
      get { return _settings.DiscardGap; }
      set
      {
        if (DiscardGap != value)
        {
          _settings.DiscardGap = value;
          RaisePropertyChanged();
          UpdateDisplayMode();
        }
      }
    }

    public Point3d Point
    {
      get { return _settings.Point; }
      set
      {
        if (!value.EpsilonEquals(Point, CompareEpsilon))
        {
          _settings.Point = value;
          RaisePropertyChanged();
          UpdateDisplayMode();
        }
      }
    }

    public Vector3d Direction
    {
      get { return _settings.Direction; }
      set
      {
        if (!value.EpsilonEquals(Direction, CompareEpsilon))
        {
          _settings.Direction = value;
          RaisePropertyChanged();
          UpdateDisplayMode();
        }
      }
    }

    void UpdateDisplayMode()
    {
      // All ten band colors are sent as ARGB integers regardless of UsedBandColorCount; the count
      // is passed separately.
      int[] colors = new int[10];
      for (int i = 0; i < 10; i++)
      {
        colors[i] = _settings.GetBandColor(i).ToArgb();
      }
      UnsafeNativeMethods.RHC_UpdateZebra2Settings((int)_settings.DrawMode, _settings.Frequency, _settings.GapSize, _settings.Falloff, _settings.RotationRadians, colors, _settings.GapColor.ToArgb(), _settings.UsedBandColorCount, _settings.DiscardGap, _settings.Point, _settings.Direction);
      if (_redrawEnabled)
        _doc.Views.Redraw();
    }
  }
}
