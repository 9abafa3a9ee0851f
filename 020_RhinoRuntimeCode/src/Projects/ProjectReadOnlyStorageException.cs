/*
 * Storage exception for a project that cannot write to a storage target. It carries the
 * IStorageFilter involved so handlers can inspect which target was refused.
 */
using System;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Projects
{
  public class ProjectReadOnlyStorageException : 
    InvalidStorageException
  {
    public IStorageFilter StorageFilter { get; }

    /// <summary>
    /// Builds its message from the filter's Description, so a null filter throws
    /// NullReferenceException here. The other constructors use the message as given.
    /// </summary>
    public ProjectReadOnlyStorageException(
      IStorageFilter filter)
      : base(
        $"Project does not support writing to \"{filter.Description}\"")
    {
      StorageFilter = filter;
    }
    
    public ProjectReadOnlyStorageException(
      IStorageFilter filter,
      string message) 
      : base(
        message) 
    {
      StorageFilter = filter;
    }

    public ProjectReadOnlyStorageException(
      IStorageFilter filter,
      string message, 
      Exception inner) 
      : base(
        message, 
        inner) 
    {
      StorageFilter = filter;
    }
  }
}
