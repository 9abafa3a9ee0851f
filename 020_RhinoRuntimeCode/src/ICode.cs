/*
 * Declares what a piece of code exposes: its language, Guid identity, title, description, text,
 * Uri, input and output parameters and a signature. It also declares handler delegates that
 * receive the Code, optionally with event arguments.
 */
using System;
using System.Collections.Generic;

using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code
{
  public delegate void CodeEventHandler(Code code);
  public delegate void CodeEventHandler<TEventArgs>(Code code, TEventArgs args) where TEventArgs : EventArgs;

  public interface ICode : ISerializable, IEquatable<ICode>, IComparable<ICode>
  {
    #region Properties
    LanguageSpec LanguageSpec { get; }

    Guid Id { get; }

    string Title { get; }
    string Description { get; }

    string Text { get; }

    Uri Uri { get; }

    IEnumerable<Param> Inputs { get; }
    IEnumerable<Param> Outputs { get; }

    string Signature { get; }
    #endregion
  }
}
