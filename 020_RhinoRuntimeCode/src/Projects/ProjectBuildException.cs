/*
 * Exception for a failed project build; it derives from ProjectException, so handlers for that
 * type or for LibraryException also catch it.
 */
using System;

namespace Rhino.Runtime.Code.Projects
{
  public class ProjectBuildException : ProjectException
  {
    public ProjectBuildException() { }
    
    public ProjectBuildException(
      string message) 
      : base(
        message) { }

    public ProjectBuildException(
      string message, 
      Exception inner) 
      : base(
        message, 
        inner) { }
  }
}
