/*
 * Exception for a failed project preview. As a ProjectException subtype, handlers for
 * ProjectException or LibraryException also catch it.
 */
using System;

namespace Rhino.Runtime.Code.Projects
{
  public class ProjectPreviewException : ProjectException
  {
    public ProjectPreviewException() { }
    
    public ProjectPreviewException(
      string message) 
      : base(
        message) { }
    
    public ProjectPreviewException(
      string message, 
      Exception inner) 
      : base(
        message, 
        inner) { }
  }
}
