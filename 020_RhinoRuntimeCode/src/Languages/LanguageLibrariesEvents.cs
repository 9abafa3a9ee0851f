/*
 * Carries the kind of change to a language library set, Added, Removed or Changed, and defines the
 * handler that receives the library with it.
 */
using System;

namespace Rhino.Runtime.Code.Languages
{
  public class LibrarySetEventArgs : EventArgs
  {
    public enum Kinds
    {
      Added,
      Removed,
      Changed
    }

    public Kinds Kind { get; }

    public LibrarySetEventArgs (LibrarySetEventArgs.Kinds changeKind)
    {
      Kind = changeKind;
    }
  }

  public delegate void LanguageLibrariesChangedHandler(ILanguageLibrary library, LibrarySetEventArgs args);
}
