/*
 * Holds one debugger watch expression as text, with value equality on that text and serialization
 * under the key "expression". Empty is a shared instance whose text is empty, built through the
 * protected data constructor. The public constructors reject null or empty text, so only that path
 * leaves the text empty.
 */
using Rhino.Runtime.Code.Serialization;
using System;

namespace Rhino.Runtime.Code.Execution.Debugging
{
  public class DebugExpression : IEquatable<DebugExpression>, ISerializable
  {
    public static DebugExpression Empty { get; } = new DebugExpression();
    public string ExpressionString { get; protected set; } = string.Empty;

    [DataConstructor]
    protected DebugExpression() { }
    public DebugExpression(string expression)
    {
      if (string.IsNullOrEmpty(expression)) { throw new ArgumentNullException(nameof(expression)); }
      
      ExpressionString = expression;
    }
    /// <summary>
    /// The expression that names a variable: its identifier.
    /// </summary>
    public DebugExpression(ExecVariableIdentity id) : this(id.Identifier) { }

    #region operators
    public static bool operator ==(DebugExpression left, DebugExpression right)
    {
      // Two nulls are equal; a null and a non-null never are.
      if (object.ReferenceEquals(left, null))
        return object.ReferenceEquals(right, null) ? true : false;

      return left.Equals(right);
    }

    public static bool operator !=(DebugExpression left, DebugExpression right) => !(left == right);

    public virtual bool Equals(DebugExpression other)
    {
      if (object.ReferenceEquals(other, null)) return false;

      // Ordinal, case-sensitive comparison: "x" and "X" are different expressions.
      return ExpressionString.Equals(other.ExpressionString);
    }

    public override bool Equals(object obj)
    {
      if (obj == null) return false;
      if (ReferenceEquals(this, obj)) return true;

      return Equals(obj as DebugExpression);
    }

    public override int GetHashCode()
    {
      return ExpressionString.GetHashCode();
    }
    #endregion operators

    public void Read(IReader reader)
    {
      // A missing key leaves the current text, so a freshly data-constructed instance stays empty.
      if (reader.TryReadString("expression", out var expressionStr)) { ExpressionString = expressionStr; }
    }
    public void Write(IWriter writer)
    {
      // Empty text writes nothing, which a later Read turns back into an empty expression.
      if (string.IsNullOrEmpty(ExpressionString)) { return; }
      writer.WriteString("expression", ExpressionString);
    }
  }
}
