namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// Base class for the <see cref="CodeSpecifier{TResult}"/> representing code
  /// as a block of contiguous text.
  /// </summary>
  /// <typeparam name="TResult"></typeparam>
  public abstract class CodeSpecifierByText<TResult> : CodeSpecifier<TResult>
    where TResult : CodeSpecifierResult
  {
    /// <summary>
    /// The maximum number of lines to display in the language information.
    /// </summary>
    protected int m_maxlines = 32;

    protected CodeSpecifierByText(TResult defaultResult)
      : base(defaultResult) { }
    protected CodeSpecifierByText(TResult defaultResult, int maxLines)
       : base(defaultResult)
    {
      // maxLines is stored without a range check. The default is 32.
      m_maxlines = maxLines;
    }
  }
}
