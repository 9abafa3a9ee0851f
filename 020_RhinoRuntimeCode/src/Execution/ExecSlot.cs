/*
 * Value that also carries the identity of the variable it came from: each constructor passes its
 * value arguments to the matching ExecValue constructor and adds only Id, and the copy constructor
 * reuses the source's Id object.
 */
namespace Rhino.Runtime.Code.Execution;

using System;

public class ExecSlot : ExecValue 
{
    public ExecSlotIdentity Id { get; }

    public ExecSlot(ExecSlotIdentity id, ExecExpression expression,
        string valueTypeRepr, string valueRepr, object value, bool canExpand)
        : base(expression, valueTypeRepr, valueRepr, value, canExpand)
    {
        Id = id;
    }
    public ExecSlot(ExecSlotIdentity id, ExecExpression expression,
        Type type, object value) : base(expression, type, value)
    {
        Id = id;
    }
    public ExecSlot(ExecSlotIdentity id, ExecExpression expression, object value) : base(expression, value) 
    {
        Id = id;
    }
    public ExecSlot(ExecSlotIdentity id, ExecValue value) : base(value)
    {
        Id = id;
    }

    public ExecSlot(ExecSlot slot) : base(slot) 
    {
        Id = slot.Id;
    }
}
