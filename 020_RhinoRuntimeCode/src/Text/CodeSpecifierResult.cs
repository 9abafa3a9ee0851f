using System;

namespace Rhino.Runtime.Code.Text
{
  public abstract class CodeSpecifierResult : IEquatable<ICode>
  {
    /// <summary>
    /// Indicates whether the code <see cref="CodeSpecifier{TResult}.Specify(ICode)"/> has been specified.
    /// </summary>
    protected bool m_specified;
    /// <summary>
    /// Gets the signature of code, which is determined by its underlying type.
    /// </summary>
    protected readonly string m_signature = string.Empty;

    public CodeSpecifierResult() { }
    public CodeSpecifierResult(bool specified)
    {
      m_specified = specified;
    }
    public CodeSpecifierResult(bool specified, ICode code)
      : this(specified)
    {
      // The signature is captured at construction, so a later change to the code's Signature makes
      // Equals fail and forces a new parse. A null signature is stored as empty.
      m_signature = code.Signature ?? string.Empty;
    }
    public CodeSpecifierResult(CodeSpecifierResult result)
      : this(result.m_specified)
    {
      m_signature = result.m_signature ?? string.Empty;
    }

    public virtual bool Equals(ICode other)
    {
      // Equality rests on the signature alone; m_specified is not compared. A null code never
      // matches.
      return (other is object && m_signature == other.Signature);
    }
  }
}
