/*
 * Describes one progress step by a ProgressState, a description and a metadata dictionary; the
 * constructor sets all three once, using the state's localized stock text unless a custom
 * description is given.
 */
using Rhino.UI;
using System.Collections.Generic;

namespace TelteRa.CloudZoo
{
  public enum ProgressState
  {
    AwaitingLogin,
    UpdatingOpenIDToken,
    GettingLease,
    VoidingLease,
    VoidingLeases,
    LoggingOut,
    Other
  }

  public class ProgressInfo
  {
    public ProgressInfo(ProgressState state, Dictionary<object, object> metadata = null, string customDescription = null)
    {
      // The caller's dictionary is copied, so later changes to it do not reach this instance; null
      // gives an empty dictionary.
      if (metadata != null) _metadata = new Dictionary<object, object>(metadata);
      else _metadata = new Dictionary<object, object>();

      // Only null falls back to the stock text, so an empty custom string is kept as the
      // description.
      if (customDescription != null)
      {
        Description = customDescription;
      }
      else
      {
        Description = _GetProgressStateDescription(state);
      }

      State = state;
    }

    string _GetProgressStateDescription(ProgressState state)
    {
      switch (state)
      {
        case ProgressState.AwaitingLogin:
          return Localization.LocalizeString("Your web browser opened to login. Waiting for you to login...", 19);
        case ProgressState.UpdatingOpenIDToken:
          return Localization.LocalizeString("Fetching latest account information...", 20);
        case ProgressState.GettingLease:
          return Localization.LocalizeString("Fetching license from Cloud Zoo...", 21);
        case ProgressState.VoidingLease:
          return Localization.LocalizeString("Returning license to Cloud Zoo...", 22);
        case ProgressState.VoidingLeases:
          return Localization.LocalizeString("Returning licenses to Cloud Zoo...", 23);
        case ProgressState.LoggingOut:
          return Localization.LocalizeString("Logging out of Rhino...", 24);
        // Other, and any value outside the named members, gets the generic text.
        default:
          return Localization.LocalizeString("Performing Cloud Zoo tasks...", 25);
      }
    }

    /// <summary>
    /// Each read returns a fresh copy, so changes made by a caller never affect the stored
    /// dictionary.
    /// </summary>
    public Dictionary<object, object> Metadata => new Dictionary<object, object>(_metadata);

    Dictionary<object, object> _metadata;

    public string Description { get; private set; }

    public ProgressState State { get; private set; }
  }
}
