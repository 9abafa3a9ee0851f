using Newtonsoft.Json.Linq;
using System;

namespace TelteRa.CloudZoo
{
  /// <summary>
  /// The Cloud Zoo server refused a request. Data["Error"] holds the server's error code (one of
  /// Errors when known) and Message the server's message.
  /// </summary>
  public class TelteRaCloudZooServerException : Exception
  {
    public enum Errors
    {
      ErrorUnknown,
      ErrorInvalidCredentials,
      ErrorForbidden,
      ErrorUserLeaseNoLicenses,
      ErrorUserLeaseNoValidSeats,
      ErrorUserLeaseLicensesExpired,
      ErrorSeatBillingNotSupported,
      ErrorHourlyBillingNotSupported,
    }

    public TelteRaCloudZooServerException(string error, string message) : base(message)
    {
      Data["Error"] = error;
    }

    /// <summary>Reads the server's error answer ({"Error": code, "Message": text}); an answer that is not one gives ErrorUnknown.</summary>
    public static TelteRaCloudZooServerException FromRawResponse(string rawResponse)
    {
      string error = null, message = null;
      try
      {
        var json = JObject.Parse(rawResponse);
        error = json.Value<string>("Error");
        message = json.Value<string>("Message");
      }
      catch (Exception)
      {
      }
      return new TelteRaCloudZooServerException(error ?? nameof(Errors.ErrorUnknown), message ?? rawResponse);
    }
  }
}
