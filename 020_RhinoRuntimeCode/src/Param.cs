using System;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code
{
  /// <summary>
  /// An input or output of a code: a name, a value type and, when strict, the rule that values
  /// set must be of that type.
  /// </summary>
  public class Param : ParamSpec, ISerializable
  {
    [DataConstructor]
    protected Param() : base("_") { Name = string.Empty; }

    public Param(string name) : base(name) { }
    public Param(string name, bool isStrict) : base(name) => IsStrict = isStrict;
    public Param(string name, Type type) : base(name, type) { }
    public Param(string name, Type type, bool isStrict) : base(name, type) => IsStrict = isStrict;
    public Param(string name, ParamType type) : base(name, type) { }
    public Param(string name, ParamType type, bool isStrict) : base(name, type) => IsStrict = isStrict;

    public bool IsStrict { get; protected set; }
    public string Description { get; set; } = string.Empty;

    /// <summary>
    /// Whether the script gets the parameter as a name it does not declare itself.
    /// </summary>
    public bool AutoDeclare { get; set; }

    /// <summary>
    /// Changes with the name, the value type or strictness.
    /// </summary>
    public string Signature => StorageCharData.ComputeSignature($"{Name}:{ValueType.Signature}:{IsStrict}");

    public override string ToString() => $"{Name} ({ValueType.Name})";

    public virtual void Read(IReader reader)
    {
      Name = reader.ReadString("name");
      if (reader.TryRead("type", out ParamType type))
        ValueType = type;
      if (reader.TryReadBoolean("strict", out bool strict))
        IsStrict = strict;
      if (reader.TryReadString("description", out string description))
        Description = description;
    }

    public virtual void Write(IWriter writer)
    {
      writer.WriteString("name", Name);
      writer.Write("type", ValueType);
      if (IsStrict)
        writer.WriteBoolean("strict", IsStrict);
      if (!string.IsNullOrEmpty(Description))
        writer.WriteString("description", Description);
    }
  }
}
