namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// Reads something a code states about itself (language, packages, parameters...) out of it.
  /// </summary>
  public interface ICodeSpecifier
  {
    /// <summary>
    /// Whether this specifier gives results of type <typeparamref name="T"/>.
    /// </summary>
    bool Specifies<T>();

    object Specify(ICode code);
  }
}
