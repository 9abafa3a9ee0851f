/*
 * Concurrent set of watch expressions. It raises Changed after a bulk replace through Set, and
 * after each change that the base set reports through OnHashSetChanged.
 */
using Rhino.Runtime.Code.Serialization;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Execution.Debugging
{
  public sealed class DebugExpressionSet : ConcurrentHashSet<DebugExpression>, ISerializable
  {
    public event DebugExpressionSetChangedEventHandler Changed;

    [DataConstructor]
    public DebugExpressionSet() { }
    public DebugExpressionSet(IEnumerable<DebugExpression> expressions) : base(expressions)
    {
    }

    public void Set(IEnumerable<DebugExpression> expressions)
    {
      // Changed fires once after the whole Reset, with the set itself as sender.
      Reset(expressions);
      if (Changed is not null) Changed(this);
    }

    protected override void OnHashSetChanged() 
    {
      base.OnHashSetChanged();
      if (Changed is not null) Changed(this);
    }

    #region ISerializable impl
    public void Read(IReader reader) { }
    public void Write(IWriter writer) { }
    #endregion ISerializable impl
  }
}
