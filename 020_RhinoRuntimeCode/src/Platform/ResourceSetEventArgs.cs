/*
 * Event arguments naming a resource set change as Added or Removed; unlike the library set
 * arguments there is no Changed kind.
 */
using System;

namespace Rhino.Runtime.Code.Platform
{
  public class ResourceSetEventArgs : EventArgs
  {
    public enum Kinds
    {
      Added,
      Removed
    }

    public Kinds Kind { get; }

    public ResourceSetEventArgs (ResourceSetEventArgs.Kinds changeKind)
    {
      Kind = changeKind;
    }
  }
}
