/*
 * Defines abstract library bases that add expand, reduce and visit operations. The two-parameter
 * form fixes the shelf type, and the three-parameter form passes construction to Library. Untyped
 * IFastLibrary calls taking any ILibraryPath are checked and routed to abstract typed overloads.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using Rhino.Runtime.Code.Serialization;


namespace Rhino.Runtime.Code
{
  public abstract class FastLibrary<TPath, TCode> : FastLibrary<ILibraryShelf<TPath, TCode>, TPath, TCode>, IFastLibrary<TPath, TCode>
    where TPath : class, ILibraryPath
    where TCode : class, ICode
  {
    /// <summary>
    /// Parameterless constructor marked for the serialization layer.
    /// </summary>
    [DataConstructor]
    protected FastLibrary() : base() { }

    protected FastLibrary(Uri baseUri) : base(baseUri) { }

    protected FastLibrary(Uri baseUri, IEnumerable<TCode> collection) : base(baseUri, collection) { }
  }

  public abstract class FastLibrary<TShelf, TPath, TCode> : Library<TShelf, TPath, TCode>, IFastLibrary<TShelf, TPath, TCode>
    where TShelf : ILibraryShelf<TPath, TCode>
    where TPath : class, ILibraryPath
    where TCode : class, ICode
  {
    [DataConstructor]
    protected FastLibrary() : base() { }

    protected FastLibrary(Uri baseUri) : base(baseUri) { }

    protected FastLibrary(Uri baseUri, IEnumerable<TCode> collection) : base(baseUri, collection) { }

    public abstract Task Expand(TPath path, CancellationToken token);
    /// <summary>
    /// A path of another runtime type, or null, fails the pattern match and throws
    /// ArgumentTypeException naming TPath, so subclasses only ever see typed paths.
    /// </summary>
    async Task IFastLibrary.Expand(ILibraryPath path, CancellationToken token)
    {
      if (path is TPath typedPath)
      {
        await Expand(typedPath, token);
      }
      else
      {
        throw new ArgumentTypeException(nameof(path), typeof(TPath));
      }
    }

    public abstract Task Expand(TPath path, ILibraryFilter filter, CancellationToken token);
    /// <summary>
    /// Same check as the unfiltered overload; the filter passes through unchecked, null included.
    /// </summary>
    async Task IFastLibrary.Expand(ILibraryPath path, ILibraryFilter filter, CancellationToken token)
    {
      if (path is TPath typedPath)
      {
        await Expand(typedPath, filter, token);
      }
      else
        throw new ArgumentTypeException(nameof(path), typeof(TPath));
    }

    public abstract Task Reduce(TPath path);
    async Task IFastLibrary.Reduce(ILibraryPath path)
    {
      if (path is TPath typedPath)
      {
        await Reduce(typedPath);
      }
      else
      {
        throw new ArgumentTypeException(nameof(path), typeof(TPath));
      }
    }

    /// <summary>
    /// Left to subclasses; it takes no path, so no type check applies.
    /// </summary>
    public abstract Task Visit(ILibraryVisitor visitor, CancellationToken token);
  }
}
