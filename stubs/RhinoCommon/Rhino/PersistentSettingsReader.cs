// Stand-in for a reader of one section of the host's platform settings store.
namespace Rhino
{
  public class PersistentSettingsReader
  {
    readonly PersistentSettings m_section;
    internal PersistentSettingsReader(PersistentSettings section) { m_section = section; }
    public bool TryGetString(string key, out string value) { return m_section.TryGetString(key, out value); }
  }
}
