/*
 * Declares an equatable filter that tests library paths and codes through separate overloads.
 */
using System;

namespace Rhino.Runtime.Code
{
  public interface ILibraryFilter : IEquatable<ILibraryFilter>
  {
    #region Methods
    bool Matches(ILibraryPath path);

    bool Matches(ICode code);
    #endregion
  }
}
