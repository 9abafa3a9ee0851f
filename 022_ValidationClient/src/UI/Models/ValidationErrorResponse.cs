namespace ValidationClient.UI.Models
{
  /// <summary>
  /// Why the licensing service refused to validate a key, as it answers (JSON): its message, and
  /// when the key is held in an online account, hints to that account and device.
  /// </summary>
  public class ValidationErrorResponse
  {
    public string message { get; set; }
    public bool email_has_license_in_cloud_zoo { get; set; }
    public string existing_email_hint { get; set; }
    public string existing_device_name { get; set; }
    public string existing_device_hint { get; set; }
  }
}
