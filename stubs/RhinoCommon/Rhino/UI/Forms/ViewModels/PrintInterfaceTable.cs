// Stand-in for the host's table of the print dialog's current view model.
namespace Rhino.UI.Forms.ViewModels
{
  public static class PrintInterfaceTable
  {
    /// <summary>The view model of the last print dialog, or the one a scripted print published.</summary>
    public static PrintOptionsViewModel ViewModel { get; set; }

    /// <summary>A new view model holding the saved print settings.</summary>
    public static PrintOptionsViewModel GetViewModelForPrinting(PersistentSettings settings, bool selectedObjectsOnly)
    {
      var vm = new PrintOptionsViewModel();
      vm.LoadSettings(settings);
      if (selectedObjectsOnly) vm.OnlySelectedObjects = true;
      return vm;
    }
  }
}
