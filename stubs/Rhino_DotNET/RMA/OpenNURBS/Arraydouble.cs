// Stand-in for the older host API's growable array of doubles.
using System.Collections.Generic;

namespace RMA.OpenNURBS
{
  public class Arraydouble
  {
    readonly List<double> m_items = new List<double>();
    public void Append(double value) { m_items.Add(value); }
    public int Count() { return m_items.Count; }
    public double this[int index] { get { return m_items[index]; } set { m_items[index] = value; } }
  }
}
