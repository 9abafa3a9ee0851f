using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Commands.Commands.ImportExportSettings
{
  /// <summary>
  /// Plain property-change base for the settings transfer view models.
  /// </summary>
  internal abstract class SimpleViewModel : INotifyPropertyChanged
  {
    public event PropertyChangedEventHandler PropertyChanged;

    protected void RaisePropertyChanged([CallerMemberName] string propertyName = null)
    {
      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
  }
}
