// Stand-in for the licences the host's licence manager holds: it reads them from the licence
// service, which here refuses, so the collection stays empty.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Runtime
{
  public class LicenseCollection : IEnumerable<License>
  {
    readonly List<License> m_licenses = new List<License>();
    public LicenseCollection() { }
    public int Count => m_licenses.Count;
    /// <summary>Reads the licences again from the licence service: it grants none.</summary>
    public void Initialize() { m_licenses.Clear(); }
    public IEnumerator<License> GetEnumerator() { return m_licenses.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
