// Stand-in for the package manager client's error (a package or version the sources do not have).
using System;

namespace Yak
{
  public class YakException : Exception
  {
    public YakException(string message) : base(message) { }
    public YakException(string message, Exception inner) : base(message, inner) { }
  }
}
