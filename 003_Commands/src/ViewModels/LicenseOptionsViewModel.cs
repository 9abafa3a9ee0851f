using System.Collections.Generic;
using Rhino.Runtime;
using Rhino.UI;

namespace Commands.ViewModels
{
  /// <summary>
  /// Data behind the Licenses options page: the licences the host's licence manager holds. The
  /// page itself is added to the Options dialog by the plug-in through OptionsDialogPages.
  /// </summary>
  class LicenseOptionsViewModel : ViewModel
  {
    /// <summary>The licences shown; the panel initializes the collection before it lists it.</summary>
    public LicenseCollection LicenseCollection { get; } = new LicenseCollection();

    /// <summary>Adds the Licenses page to the Options dialog pages.</summary>
    public static void OptionsDialogPages(List<OptionsDialogPage> pages)
    {
      pages.Add(new LicenseOptionsPage());
    }

    class LicenseOptionsPage : OptionsDialogPage
    {
      UI.LicenseOptionsPanel m_panel;

      public LicenseOptionsPage() : base(Localization.LocalizeString("Licenses", 606))
      {
      }

      public override object PageControl => m_panel ?? (m_panel = new UI.LicenseOptionsPanel());

      /// <summary>The list is read again each time the page is shown, so it follows licence changes.</summary>
      public override bool OnActivate(bool active)
      {
        if (active)
          m_panel?.InitLicenseList();
        return true;
      }

      public override void OnHelp()
      {
        RhinoHelp.Show("options/licenses.htm");
      }
    }
  }
}
