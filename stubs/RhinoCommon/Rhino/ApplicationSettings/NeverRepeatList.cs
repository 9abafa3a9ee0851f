// Stand-in for the host's list of commands that Enter does not repeat, kept for the session.
namespace Rhino.ApplicationSettings
{
  public static class NeverRepeatList
  {
    static string[] s_names = new string[0];
    public static bool UseNeverRepeatList { get; set; } = true;
    public static string[] CommandNames() { return (string[])s_names.Clone(); }
    public static int SetList(string[] commandNames) { s_names = commandNames == null ? new string[0] : (string[])commandNames.Clone(); return s_names.Length; }
  }
}
