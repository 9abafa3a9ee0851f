namespace Rhino.Runtime.Code
{
  /// <summary>
  /// Generic shorthand for a <see cref="ParamType"/> of <typeparamref name="TType"/>. <br/>
  /// <example>
  /// For example:
  /// <code>ParamType&lt;double&gt;()</code>
  /// </example>
  /// </summary>
  public class ParamType<TType> : ParamType
  {
    /// <summary>
    /// Shorthand for passing typeof(TType) to the base constructor.
    /// </summary>
    public ParamType() : base(typeof(TType)) { }
  }
}
