// Stand-in for the view model of the host's hatch object properties page, kept in the document's runtime data:
// the gradient shown, and the edits made on the page passed on to a running gradient command.
using System;
using Rhino.Display;

namespace Rhino.UI.ViewModels
{
  public class HatchObjectPropertiesViewModel : ViewModel
  {
    ColorGradient m_gradient;
    int m_fill_style;
    double m_repeat = 1.0;
    bool m_reflected, m_command_running;

    /// <summary>Whether a command edits the gradient: the page passes its edits to it through the Panel* events.</summary>
    public bool CommandIsRunning { get => m_command_running; set => SetProperty(value, ref m_command_running); }
    public ColorGradient Gradient => m_gradient;
    public int FillStyleIndex => m_fill_style;
    public double Repeat => m_repeat;
    public bool Reflected => m_reflected;

    public event EventHandler<Tuple<ColorStop[], bool>> PanelStopsChanged;
    public event EventHandler<int> PanelFillStyleChanged;
    public event EventHandler<double> PanelRepeatChanged;
    public event EventHandler PanelReverseGradient;
    public event EventHandler PanelResetGradientBoundary;

    /// <summary>The command's gradient (null: none) is shown on the page.</summary>
    public void SyncFromCommand(ColorGradient gradient)
    {
      m_gradient = gradient;
      RaisePropertyChanged(nameof(Gradient));
    }
    public void SyncOptionsFromCommand(int fillStyleIndex, double repeat, bool reflected)
    {
      m_fill_style = fillStyleIndex;
      m_repeat = repeat;
      m_reflected = reflected;
      RaisePropertyChanged(nameof(FillStyleIndex));
      RaisePropertyChanged(nameof(Repeat));
    }

    // the page's edits
    public void SetStops(ColorStop[] stops, bool isDragging) { PanelStopsChanged?.Invoke(this, Tuple.Create(stops, isDragging)); }
    public void SetFillStyle(int index) { PanelFillStyleChanged?.Invoke(this, index); }
    public void SetRepeat(double repeat) { PanelRepeatChanged?.Invoke(this, repeat); }
    public void ReverseGradient() { PanelReverseGradient?.Invoke(this, EventArgs.Empty); }
    public void ResetGradientBoundary() { PanelResetGradientBoundary?.Invoke(this, EventArgs.Empty); }
  }
}
