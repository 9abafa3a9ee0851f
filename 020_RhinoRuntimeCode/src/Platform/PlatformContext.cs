/*
 * Holds the data passed around a single invoke or pause: an invoke carries options plus input and
 * output parameter sets, whose conversion directions are incoming and outgoing respectively. A
 * pause carries a required message, an optional description and an id.
 */
using Rhino.Runtime.Code.Execution;
using System;

namespace Rhino.Runtime.Code.Platform {

  public sealed class InvokeContext {
    public ContextOptions Options { get; } = new ContextOptions();
    public ContextParams Inputs { get; set; } = new ContextParams(ConvertDirection.Incoming);
    public ContextParams Outputs { get; set; } = new ContextParams(ConvertDirection.Outgoing);
  }

  public sealed class PauseContext {
    public string Message { get; }
    public Guid Id { get; } = Guid.NewGuid();
    public string Description { get; set; } = string.Empty;
    public ContextOptions Options { get; } = new ContextOptions();

    public PauseContext(string message) {
      // An empty message is refused as well as null, both with ArgumentNullException.
      if (string.IsNullOrEmpty(message))
        throw new ArgumentNullException(nameof(message));
      Message = message;
    }
    /// <summary>
    /// The message check runs first, then an empty Guid is refused; otherwise the given id replaces
    /// the generated one.
    /// </summary>
    public PauseContext(Guid id, string message) : this(message) {
      if (id == Guid.Empty)
        throw new ArgumentException("Id can not be empty", nameof(id));
      Id = id;
    }
  }
}
