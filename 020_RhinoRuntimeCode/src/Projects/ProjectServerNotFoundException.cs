/*
 * Exception for a project server that cannot be found. Unlike the other project exceptions, it
 * derives from RegistryException, so ProjectException handlers do not catch it.
 */
using System;
using Rhino.Runtime.Code.Registry;

namespace Rhino.Runtime.Code.Projects
{
  public class ProjectServerNotFoundException : RegistryException
  {
    public ProjectServerNotFoundException() { }
    
    public ProjectServerNotFoundException(
      string message) 
      : base(
        message) { }
    
    public ProjectServerNotFoundException(
      string message, 
      Exception inner) 
      : base(
        message, 
        inner) { }
  }
}
