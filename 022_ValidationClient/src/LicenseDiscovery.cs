/*
 * Gathers a user's account, team and device details and asks the licensing service whether a
 * license can be found for them. GetUserParameters checks the registration emails, reads team ids
 * from the accounts service and fills a LicenseDiscoveryUserParameters. DiscoverLicense and
 * CreateLicenseDiscovery turn that object into a URL-encoded query for GET /license/discover and
 * parse the JSON reply into LicenseDiscoveryStatus. LicenseDiscoveryGetUnassignedData makes the
 * same request from the UI model's own parameters. Every request method returns null on any
 * exception, and only GetUserParameters and CreateLicenseDiscovery report why through a
 * NetworkFailure.
 */
namespace ValidationClient
{
  using Newtonsoft.Json;
  using Rhino;
  using Rhino.Runtime;
  using Rhino.UI.Analytics;
  using System.Collections.Generic;
  using System.Collections.Specialized;
  using System.Linq;
  using ValidationClient.UI;
  using ValidationClient.UI.Models;

  public class LicenseDiscovery
  {
    /// <summary>
    /// Holds the last query built by CreateLicenseDiscovery so its catch block can log it. Because
    /// it is static, all callers share it and each call overwrites it.
    /// </summary>
    private static string m_query_params;

    private static string GenerateQueryString(LicenseUiModel uiModel)
    {
      NameValueCollection queryString = new NameValueCollection
      {
        { "ClientName", uiModel.UserParameters.ClientName },
        { "ClientVersion", uiModel.UserParameters.ClientVersion },
        { "UserId", uiModel.UserParameters.UserId },
        { "DeviceId", uiModel.UserParameters.DeviceId },
        { "DeviceName", uiModel.UserParameters.DeviceName },
        { "Email", uiModel.UserParameters.Email },
        { "ProductId", uiModel.UserParameters.ProductId }
      };

      var array = queryString.AllKeys.SelectMany(queryString.GetValues, (key, value) => $"{System.Web.HttpUtility.UrlEncode(key)}={System.Web.HttpUtility.UrlEncode(value)}").ToArray();
      return "?" + string.Join("&", array);
    }

    /// <summary>
    /// Builds its query from uiModel.UserParameters, which supplies no TeamId or license keys, and
    /// reports no failure reason.
    /// </summary>
    public static LicenseDiscoveryStatus LicenseDiscoveryGetUnassignedData(LicenseUiModel uiModel)
    {
      try
      {
        var settings = new JsonSerializerSettings
        {
          MissingMemberHandling = MissingMemberHandling.Ignore,
          NullValueHandling = NullValueHandling.Ignore,
          DateFormatHandling = DateFormatHandling.IsoDateFormat,
          TypeNameHandling = TypeNameHandling.None
        };

        string query_string = GenerateQueryString(uiModel);
        var response = ApiConnection.Get("/license/discover" + query_string);
        // If the reply content is null, DeserializeObject throws and the catch returns null, the
        // same result as a failed request.
        return JsonConvert.DeserializeObject<LicenseDiscoveryStatus>(response.content, settings);
      }
      catch
      {
        return null;
      }
    }

    /// <summary>
    /// Returns null in three ways. If the email check fails, failure carries that message with
    /// Fault None. If the accounts reply deserializes to null, failure stays None. If an exception
    /// is thrown, failure is classified by NetworkFailure.FromException.
    /// </summary>
    public static LicenseDiscoveryUserParameters GetUserParameters(LicenseUiModel uiModel, out NetworkFailure failure)
    {
      failure = NetworkFailure.None;
      try
      {
        // Runs before any network call, so a mismatched or empty email never reaches the accounts
        // service. The error text is also written to uiModel.ErrorMessage.
        if (!uiModel.Registration.EmailAddressesMatchAndAreNotEmpty(out string email_error))
        {
          uiModel.ErrorMessage = email_error;
          failure = new NetworkFailure { Fault = NetworkFault.None, Message = email_error };
          return null;
        }

        var settings = new JsonSerializerSettings
        {
          MissingMemberHandling = MissingMemberHandling.Ignore,
          NullValueHandling = NullValueHandling.Ignore,
          DateFormatHandling = DateFormatHandling.IsoDateFormat,
        };

        // The email is appended to the path as it stands, without URL encoding.
        var response = RhinoAccountsConnection.Get("/public/user/" + uiModel.Registration.EmailAddress);
        var result = JsonConvert.DeserializeObject<LicenseDiscoveryTeamInformation>(response.content, settings);
        if (result == null)
          return null;

        // Starts TeamId with the domain group id. It then adds '&TeamId=' entries for admin,
        // member and owner groups, skipping empty ids and any id already contained in the string
        // as a substring. Example: GroupId g1, AdminGroupIds [g2], MemberGroupIds [g1, g3] and Sub
        // u give g1&TeamId=g2&TeamId=g3&TeamId=u-|-User.
        var team_string = string.Empty;
        if (!string.IsNullOrEmpty(result.Domain?.GroupId))
          team_string += result.Domain.GroupId;

        if (result.User?.AdminGroupIds?.Count > 0)
          foreach (var id in result.User?.AdminGroupIds.Where(s => !string.IsNullOrEmpty(s) && !team_string.Contains(s)))
            team_string += $"&TeamId={id}";

        if (result.User?.MemberGroupIds?.Count > 0)
          foreach (var id in result.User?.MemberGroupIds.Where(s => !string.IsNullOrEmpty(s) && !team_string.Contains(s)))
            team_string += $"&TeamId={id}";

        if (result.User?.OwnerGroupIds?.Count > 0)
          foreach (var id in result.User?.OwnerGroupIds.Where(s => !string.IsNullOrEmpty(s) && !team_string.Contains(s)))
            team_string += $"&TeamId={id}";

        // Always appended, even when User or Sub is null, which yields '&TeamId=-|-User'. With no
        // domain group id, the whole string starts with '&TeamId='.
        team_string += $"&TeamId={result.User?.Sub}-|-User";

        // Email and keys come from the UI model. Product, device, client and analytics ids come
        // from the running Rhino host. A null LicenseKey or PreviousVersionKey from the model
        // overrides the empty-string defaults.
        return new LicenseDiscoveryUserParameters
        {
          Email = uiModel.Registration?.EmailAddress,
          TeamId = team_string,
          ProductId = RhinoBuildConstants.LICENSE_GUID_THIS_VERSION.ToString(),
          DeviceName = HostUtils.DeviceName,
          DeviceId = HostUtils.DeviceId.ToString(),
          ClientName = "Rhino",
          ClientVersion = RhinoApp.Version.ToString(),
          LicenseKey = uiModel.License?.Data?.ProductLicense,
          PreviousVersionKey = uiModel.Registration?.UpgradeCDKey,
          UserId = Analytics.UserId.ToString()
        };
      }
      catch (System.Exception e)
      {
        failure = NetworkFailure.FromException(e);
        // Connectivity faults keep the localized message from FromException. Any other fault
        // replaces it with a 'User Parameters Error:' prefix plus the raw exception message, and
        // the full details go to the log.
        if (!failure.IsConnectivityFault)
          failure.Message = "User Parameters Error: " + e.Message;
        Util.Log("GetUserParameters failed ({0})\n{1}", failure.Fault, failure.Details);
        return null;
      }
    }

    /// <summary>
    /// Sends identity, team, product, device and client fields only, leaving out LicenseKey and
    /// PreviousVersionKey.
    /// </summary>
    private static string UserParametersToQueryString(LicenseDiscoveryUserParameters userInfo)
    {
      NameValueCollection queryString = new NameValueCollection
      {
        { "Email", userInfo.Email },
        { "TeamId", userInfo.TeamId },
        { "ProductId", userInfo.ProductId },
        { "DeviceName", userInfo.DeviceName },
        { "DeviceId", userInfo.DeviceId },
        { "ClientName", userInfo.ClientName },
        { "ClientVersion", userInfo.ClientVersion },
        { "UserId", userInfo.UserId }
      };

      // UrlEncode also encodes '&' and '=', so the separators built into TeamId reach the server
      // inside a single TeamId value, for example TeamId=g1%26TeamId%3dg2.
      var array = queryString.AllKeys.SelectMany(queryString.GetValues, (key, value) => $"{System.Web.HttpUtility.UrlEncode(key)}={System.Web.HttpUtility.UrlEncode(value)}").ToArray();
      return "?" + string.Join("&", array);
    }
  
    private static string UserParametersWithKeyToQueryString(LicenseDiscoveryUserParameters userInfo, bool includePreviousKey)
    {
      NameValueCollection queryString = new NameValueCollection
      {
        { "Email", userInfo.Email },
        { "LicenseKey", userInfo.LicenseKey },
        { "TeamId", userInfo.TeamId },
        { "ProductId", userInfo.ProductId },
        { "DeviceName", userInfo.DeviceName },
        { "DeviceId", userInfo.DeviceId },
        { "ClientName", userInfo.ClientName },
        { "ClientVersion", userInfo.ClientVersion },
        { "UserId", userInfo.UserId }
      };

      // When true, the collection is rebuilt with PreviousVersionKey placed right after
      // LicenseKey. Otherwise the previous key is never sent.
      if (includePreviousKey)
      { 
        queryString = new NameValueCollection
        {
        { "Email", userInfo.Email },
        { "LicenseKey", userInfo.LicenseKey },
        { "PreviousVersionKey", userInfo.PreviousVersionKey },
        { "TeamId", userInfo.TeamId },
        { "ProductId", userInfo.ProductId },
        { "DeviceName", userInfo.DeviceName },
        { "DeviceId", userInfo.DeviceId },
        { "ClientName", userInfo.ClientName },
        { "ClientVersion", userInfo.ClientVersion },
        { "UserId", userInfo.UserId }
        };

      }
      var array = queryString.AllKeys.SelectMany(queryString.GetValues, (key, value) => $"{System.Web.HttpUtility.UrlEncode(key)}={System.Web.HttpUtility.UrlEncode(value)}").ToArray();
      return "?" + string.Join("&", array);
    }

    /// <summary>
    /// Sends the same request as CreateLicenseDiscovery without the license keys. Any failure
    /// becomes null with no reason reported.
    /// </summary>
    public static LicenseDiscoveryStatus DiscoverLicense(LicenseDiscoveryUserParameters userInfo)
    {
      try
      {
        var settings = new JsonSerializerSettings
        {
          MissingMemberHandling = MissingMemberHandling.Ignore,
          NullValueHandling = NullValueHandling.Ignore,
        };

        string query_string = UserParametersToQueryString(userInfo);
        var response = ApiConnection.Get("/license/discover" + query_string);
        return JsonConvert.DeserializeObject<LicenseDiscoveryStatus>(response.content, settings);
      }
      catch
      {
        return null;
      }
    }

    /// <summary>
    /// includePreviousKey decides whether PreviousVersionKey is sent. On failure the method returns
    /// null and fills failure, which stays None on success.
    /// </summary>
    public static LicenseDiscoveryStatus CreateLicenseDiscovery(LicenseDiscoveryUserParameters userInfo, bool includePreviousKey, out NetworkFailure failure)
    {
      failure = NetworkFailure.None;
      try
      {
        var settings = new JsonSerializerSettings
        {
          MissingMemberHandling = MissingMemberHandling.Ignore,
          NullValueHandling = NullValueHandling.Ignore,
        };

        // Stored in the shared field before the request so the catch block can include the exact
        // query in its log line.
        m_query_params = UserParametersWithKeyToQueryString(userInfo, includePreviousKey);
        var response = ApiConnection.Get("/license/discover" + m_query_params);
        return JsonConvert.DeserializeObject<LicenseDiscoveryStatus>(response.content, settings);
      }
      catch (System.Exception e)
      {
        failure = NetworkFailure.FromException(e);
        if (!failure.IsConnectivityFault)
          failure.Message = "License Discovery Error: " + e.Message;
        Util.Log("CreateLicenseDiscovery failed ({0}) for {1}\n{2}", failure.Fault, m_query_params, failure.Details);
        return null;
      }
    }
 
  }
  public class DiscoveredDevices
  {
    /// <summary>
    /// Gets or sets the hostname for the discovered device.
    /// </summary>
    [JsonProperty("DeviceName")]
    public string DeviceName { get; set; }

    /// <summary>
    /// Gets or sets the operating System Name for the discovered device.
    /// </summary>
    [JsonProperty("DeviceType")]
    public string DeviceType { get; set; }
  }

  /// <summary>
  /// Carries the values GetUserParameters gathers for the query builders. The two key fields start
  /// as empty strings unless assigned.
  /// </summary>
  public class LicenseDiscoveryUserParameters
  {
    public string Email { get; set; }

    public string TeamId { get; set; }

    public string ProductId { get; set; }

    public string DeviceName { get; set; }

    public string DeviceId { get; set; }

    public string ClientName { get; set; }

    public string ClientVersion { get; set; }

    public string UserId { get; set; }

    public string LicenseKey { get; set; } = string.Empty;

    public string PreviousVersionKey { get; set; } = string.Empty;
  }

  /// <summary>
  /// Deserialized from the 'data' member of the discovery reply. MissingMemberHandling.Ignore drops
  /// JSON fields not listed here, and absent fields keep their defaults of false, 0 or null.
  /// </summary>
  public class LicenseDiscoveryData
  {
    /// <summary>
    /// Gets or sets the current status code.
    /// </summary>
    [JsonProperty("Status")]
    public int Status { get; set; }

    /// <summary>
    /// Gets or sets the current expired eval product code.
    /// </summary>
    [JsonProperty("ExpiredEvalKey")]
    public string ExpiredEvalKey { get; set; }

    /// <summary>
    /// Gets or sets the current discovered value.
    /// </summary>
    [JsonProperty("Discovered")]
    public bool Discovered { get; set; }

    /// <summary>
    /// Gets or sets the discovered devices collection.
    /// </summary>
    [JsonProperty("DiscoveredOnDevices")]
    public List<DiscoveredDevices> DiscoveredOnDevices { get; set; }

    /// <summary>
    /// Gets or sets the zoo servers collection.
    /// </summary>
    [JsonProperty("ZooHosts")]
    public Dictionary<string, string> ZooHosts { get; set; }

    /// <summary>
    /// Gets or sets the unassigned licenses value.
    /// </summary>
    [JsonProperty("UnassignedLicenses")]
    public bool UnassignedLicenses { get; set; }

    /// <summary>
    /// Gets or sets the list of un assigned licenses.
    /// </summary>
    [JsonProperty("UnassignedLicenseLocation")]
    public List<string> UnassignedLicenseLocation { get; set; }

    /// <summary>
    /// Gets or sets whether an unassigned license was found.
    /// </summary>
    [JsonProperty("UnassignedLicenseFound")]
    public bool UnassignedLicenseFound { get; set; }

    /// <summary>
    /// Gets or sets the unassigned license details collection.
    /// </summary>
    [JsonProperty("UnassignedLicenseDetails")]
    public List<Dictionary<string, string>> UnassignedLicenseDetails { get; set; }

    /// <summary>
    /// Gets or sets the dialog message.
    /// </summary>
    [JsonProperty("Message")]
    public string Message { get; set; }

    /// <summary>
    /// Gets or sets the dialog title.
    /// </summary>
    [JsonProperty("Title")]
    public string Title { get; set; }

    /// <summary>
    /// Gets or sets the next step.
    /// </summary>
    [JsonProperty("ContinueToStep")]
    public string ContinueToStep { get; set; }

    /// <summary>
    /// Gets or sets the ID of the icon to use.
    /// </summary>
    [JsonProperty("IconID")]
    public string IconId { get; set; }

    /// <summary>
    /// Gets or sets whether the previous version is valid.
    /// </summary>
    [JsonProperty("PreviousVersionLicenseIsValid")]
    public bool PreviousVersionLicenseIsValid { get; set; }

    /// <summary>
    /// Gets or sets whether a previous version is required for upgrade eligibility.
    /// </summary>
    [JsonProperty("PreviousVersionRequired")]
    public bool PreviousVersionRequired { get; set; }

    [JsonProperty("Yours")]
    public bool Yours { get; set; }

    [JsonProperty("LinkText")]
    public string LinkText { get; set; }

    [JsonProperty("URL")]
    public string Url { get; set; }
  }

  public class LicenseDiscoveryStatus
  {
    /// <summary>
    /// Gets or sets the response status.
    /// </summary>
    [JsonProperty("status")]
    public string Status { get; set; }

    /// <summary>
    /// Compares case-sensitively with "success", so "Success" or a null Status reads as false.
    /// </summary>
    public bool Success
    {
      get { return Status == "success"; }
    }

    /// <summary>
    /// Gets or sets the data returns in this response.
    /// </summary>
    [JsonProperty("data")]
    public LicenseDiscoveryData Data { get; set; }
  }

  /// <summary>
  /// Shape of the accounts service's /public/user reply that GetUserParameters reads to assemble
  /// TeamId.
  /// </summary>
  internal class LicenseDiscoveryTeamInformation
  {
    /// <summary>
    /// Gets the Domain assoicated with this user.
    /// </summary>
    [JsonProperty("domain")]
    public DomainAccountResponse Domain { get; set; }

    /// <summary>
    /// Gets the User assoicated with this user.
    /// </summary>
    [JsonProperty("user")]
    public DomainAccountUserResponse User { get; set; }
  }

  internal class DomainAccountResponse
  {
    [JsonProperty("name")]
    public string Name { get; set; }

    [JsonProperty("group_id")]
    public string GroupId { get; set; }
  }

  /// <summary>
  /// GetUserParameters reads the group id lists in admin, member, owner order. Sub becomes the
  /// final '-|-User' TeamId entry.
  /// </summary>
  internal class DomainAccountUserResponse
  {
    [JsonProperty("owner_group_ids")]
    public List<string> OwnerGroupIds { get; set; }

    [JsonProperty("member_group_ids")]
    public List<string> MemberGroupIds { get; set; }

    [JsonProperty("admin_group_ids")]
    public List<string> AdminGroupIds { get; set; }

    [JsonProperty("sub")]
    public string Sub { get; set; }
  }

  
}
