/*
 * Base exception for project errors, built on LibraryException; the build, preview and publish
 * exceptions in this namespace extend it.
 */
using System;

namespace Rhino.Runtime.Code.Projects
{
  public class ProjectException : LibraryException
  {
    public ProjectException() { }
    
    public ProjectException(
      string message) 
      : base(
        message) { }
    
    public ProjectException(
      string message, 
      Exception inner) 
      : base(
        message, 
        inner) { }
  }
}
