/*
 * Exception for a failed project publish. As a ProjectException subtype, handlers for
 * ProjectException or LibraryException also catch it.
 */
using System;

namespace Rhino.Runtime.Code.Projects
{
  public class ProjectPublishException : ProjectException
  {
    public ProjectPublishException() { }
    
    public ProjectPublishException(
      string message) 
      : base(
        message) { }
    
    public ProjectPublishException(
      string message, 
      Exception inner) 
      : base(
        message, 
        inner) { }
  }
}
