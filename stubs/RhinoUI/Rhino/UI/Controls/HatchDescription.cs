// Stand-in for the host's row of a hatch pattern list: the pattern and whether it is checked.
using System.ComponentModel;

namespace Rhino.UI.Controls
{
  public class HatchDescription : INotifyPropertyChanged
  {
    bool? m_checked = false;

    public HatchDescription(DocObjects.HatchPattern hatchPattern) { HatchPattern = hatchPattern; }

    public DocObjects.HatchPattern HatchPattern { get; }
    public string Name => HatchPattern?.Name;

    public bool? Checked
    {
      get => m_checked;
      set
      {
        if (m_checked == value) return;
        m_checked = value;
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Checked)));
      }
    }

    public event PropertyChangedEventHandler PropertyChanged;
  }
}
