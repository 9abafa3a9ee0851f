using System;

namespace Rhino.Runtime.Code.Text
{
  /// <summary>
  /// Base class for implementing code specifiers that yield a <typeparamref name="TResult"/> for a code instance.
  /// </summary>
  /// <typeparam name="TResult"></typeparam>
  public abstract class CodeSpecifier<TResult> : ICodeSpecifier<TResult>
    where TResult : CodeSpecifierResult
  {
    /// <summary>
    /// This is a single-slot cache that holds the result for the last parsed code only. Specifying
    /// a different code replaces it, so alternating between codes parses each time.
    /// </summary>
    protected TResult m_cached;

    protected abstract TResult Parse(ICode code);


    protected CodeSpecifier(TResult defaultResult)
    {
      m_cached = defaultResult;
    }

    bool ICodeSpecifier.Specifies<T>()
    {
      // Answers whether TResult can be handed out as T.
      return typeof(T).IsAssignableFrom(typeof(TResult));
    }

    object ICodeSpecifier.Specify(ICode code)
    {
      return Specify(code);
    }

    public virtual TResult Specify(ICode code)
    {
      if (!IsCached(code))
      {
        m_cached = Parse(code);
      }
      return m_cached;
    }

    /// <summary>
    /// A cache hit is decided by the result's Equals(ICode). The default result passed in must not
    /// be null, or this throws.
    /// </summary>
    protected bool IsCached(ICode code) => m_cached.Equals(code);
  }
}
