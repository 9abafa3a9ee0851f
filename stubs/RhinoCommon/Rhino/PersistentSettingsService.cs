// Stand-in for the host's platform settings store: sections of string values, kept in memory for the session.
using System;
using System.Collections.Generic;

namespace Rhino
{
  public class PersistentSettingsService
  {
    readonly Dictionary<string, PersistentSettings> m_sections = new Dictionary<string, PersistentSettings>(StringComparer.Ordinal);

    PersistentSettings Section(string section)
    {
      if (!m_sections.TryGetValue(section, out var s)) m_sections[section] = s = new PersistentSettings();
      return s;
    }
    /// <summary>A reader of the section; it sees what is written to the section later too. Null without a section name.</summary>
    public PersistentSettingsReader GetReader(string section) { return string.IsNullOrEmpty(section) ? null : new PersistentSettingsReader(Section(section)); }
    /// <summary>A writer into the section; null without a section name.</summary>
    public PersistentSettingsWriter GetWriter(string section) { return string.IsNullOrEmpty(section) ? null : new PersistentSettingsWriter(Section(section)); }
  }
}
