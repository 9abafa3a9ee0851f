/*
 * Wizard step that sets its title and shows an OfferRhinoAccountView bound to this view model.
 */
using System.Collections.Generic;
using Eto.Forms;
using Rhino.UI;
using ValidationClient.UI.Views;

namespace ValidationClient.UI.ViewModels
{
  class OfferRhinoAccount : BaseValidationStep
  {
    Control m_content;
    List<string> m_parts = new List<string>();

    public OfferRhinoAccount(Models.LicenseUiModel uiModel) : base(uiModel)
    {
      Title = Localization.LocalizeString("License Location", 471);
      BackButtonText = DefaultBackButtonText;
    }

    public override Control GetMainContent()
    {
      // The view is built once and cached, so returning to the step reuses it and keeps its state.
      if (null == m_content)
        m_content = new OfferRhinoAccountView(this);

      return m_content;
    }
  }
}
