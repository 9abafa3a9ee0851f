// Stand-in for a writer into one section of the host's platform settings store.
namespace Rhino
{
  public class PersistentSettingsWriter
  {
    readonly PersistentSettings m_section;
    internal PersistentSettingsWriter(PersistentSettings section) { m_section = section; }
    public void WriteString(string key, string value) { m_section.SetString(key, value); }
  }
}
