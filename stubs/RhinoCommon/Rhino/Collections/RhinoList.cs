// Stand-in for the host's list class.
using System.Collections.Generic;

namespace Rhino.Collections
{
  /// <summary>
  /// Derives from List&lt;T&gt; here, unlike RhinoCommon, whose RhinoList implements IList&lt;T&gt;
  /// itself.
  /// </summary>
  public class RhinoList<T> : List<T>
  {
    public RhinoList() { }
    public RhinoList(int initialCapacity) : base(initialCapacity) { }
    public RhinoList(IEnumerable<T> collection) : base(collection) { }
    public T First => Count > 0 ? this[0] : default(T);
    public T Last { get { return Count > 0 ? this[Count - 1] : default(T); } set { if (Count > 0) this[Count - 1] = value; } }
  }
}
