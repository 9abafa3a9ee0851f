// Stand-in for the host's rendering support options.
namespace Rhino.Render
{
  public static class SupportOptions
  {
    static bool s_check_support_files = true;
    /// <summary>Whether missing support files (images) are reported before a render starts.</summary>
    public static bool CheckSupportFilesBeforeRendering() { return s_check_support_files; }
    public static void SetCheckSupportFilesBeforeRendering(bool b) { s_check_support_files = b; }
  }
}
