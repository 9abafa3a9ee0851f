using System;
using Rhino.Runtime.Code.Execution;

#pragma warning disable CS1591, CS1572, CS1573

namespace Rhino.Runtime.Code
{

  /// <summary>
  /// Represents an interface object that holds the same operational state as the code unit
  /// for which it is associated.  Note that the ThisCode object may be associated with
  /// the Code unit by the incoming marshaler, so the value may be null immediately after
  /// compilation.
  /// </summary>
  public interface IThisCode
  {
    /// <summary>
    /// Gets the ID of the code associated with the this-code object.
    /// </summary>
    Guid Id { get; }
    /// <summary>
    /// Gets the URI of the code associated with the this-code object.
    /// </summary>
    Uri Uri { get; }
    /// <summary>
    /// Gets the path of the code associated with the this-code object.
    /// </summary>
    string Path { get; }

    /// <summary>
    /// Gets the current this-code associated run context object.
    /// </summary>
    bool TryGetContext(out RunContext context);
  }
}
#pragma warning restore CS1591, CS1572, CS1573
