using System;

namespace ValidationClient.UI.Models
{
  /// <summary>The user's registration: name, organization, email (typed twice) and an upgrade key; kept in the settings between runs.</summary>
  public class RegistrationModel
  {
    public string Name { get; set; } = string.Empty;
    public string Organization { get; set; } = string.Empty;
    public string EmailAddress { get; set; } = string.Empty;
    public string ConfirmEmailAddress { get; set; } = string.Empty;
    public string UpgradeCDKey { get; set; } = string.Empty;

    /// <summary>False, with the reason, when an address is empty, the two differ, or the address is not one.</summary>
    public bool EmailAddressesMatchAndAreNotEmpty(out string reason)
    {
      reason = null;
      var email = (EmailAddress ?? string.Empty).Trim();
      var confirm = (ConfirmEmailAddress ?? string.Empty).Trim();
      if (email.Length == 0)
        reason = Rhino.UI.Localization.LocalizeString("Please enter your email address.", 600);
      else if (!string.Equals(email, confirm, StringComparison.OrdinalIgnoreCase))
        reason = Rhino.UI.Localization.LocalizeString("The email addresses do not match.", 601);
      else if (email.IndexOf('@') <= 0 || email.IndexOf('@') == email.Length - 1)
        reason = Rhino.UI.Localization.LocalizeString("Please enter a valid email address.", 602);
      return reason == null;
    }

    public void Load()
    {
      Name = Settings.GetSetting("RegisteredOwner") ?? Name;
      Organization = Settings.GetSetting("RegisteredOrganization") ?? Organization;
    }

    public void Save()
    {
      Settings.SaveSetting("RegisteredOwner", Name ?? string.Empty);
      Settings.SaveSetting("RegisteredOrganization", Organization ?? string.Empty);
      Settings.SaveSetting("RegisteredEmail", EmailAddress ?? string.Empty);
    }
  }
}
