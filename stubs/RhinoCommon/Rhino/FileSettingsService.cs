// Stand-in for the host's service that writes the settings out to their files.
namespace Rhino
{
  public static class FileSettingsService
  {
    /// <summary>Set while settings files are being replaced: the session writes no settings back over them.</summary>
    public static bool PreventSettingsWriteOut { get; set; }
  }
}
