// Stand-in for the host's tether: the view model of a small form that floats next to something in a
// view (a viewport corner, an edge, a face), with its size, colours and visibility.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using Eto.Drawing;

namespace Rhino.UI.Tether
{
  public class Tether : INotifyPropertyChanged
  {
    bool m_visible;
    Color m_background = Colors.White, m_foreground = Colors.Black;
    double m_vector_scale = 1.0;

    public event PropertyChangedEventHandler PropertyChanged;
    /// <summary>Raised when the tether is closed; the forms bound to it close with it.</summary>
    public event EventHandler Closed;

    public int FormWidth { get; set; }
    public int FormHeight { get; set; }
    /// <summary>Where the form goes, in screen coordinates, once the position is computed.</summary>
    public PointF FormLocation { get; protected set; }
    public bool Visible { get => m_visible; set => SetProperty(value, ref m_visible); }
    public Color BackgroundColor { get => m_background; set => SetProperty(value, ref m_background); }
    public Color ForegroundColor { get => m_foreground; set => SetProperty(value, ref m_foreground); }
    /// <summary>How far the form sits from its anchor, as a part of the view's size.</summary>
    public double TetherVectorScale { get => m_vector_scale; set => SetProperty(value, ref m_vector_scale); }

    /// <summary>Stores the value and tells the bound controls, when it changed.</summary>
    protected bool SetProperty<T>(T value, ref T field, [CallerMemberName] string propertyName = null)
    {
      if (EqualityComparer<T>.Default.Equals(field, value)) return false;
      field = value;
      RaisePropertyChanged(propertyName);
      return true;
    }
    protected void RaisePropertyChanged(string propertyName) { PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName)); }

    /// <summary>Hides the tether and closes the forms bound to it.</summary>
    public void Close()
    {
      Visible = false;
      Closed?.Invoke(this, EventArgs.Empty);
    }
  }
}
