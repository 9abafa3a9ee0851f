/*
 * Defines the project resource item and the set that holds it. A ProjectResource decides from its
 * URI whether it is a library. When that URI is an absolute file URI, it can produce a compile
 * reference; ProjectResources gathers these across the set. The set converts all its items between
 * project-relative and absolute form by building a new set. It also re-raises base change
 * notifications as its own Changed event with project-typed arguments.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Projects
{
  public class ProjectResource : LibraryResource
  {
    /// <summary>
    /// True only when a URI is present and IsLibraryFile accepts its string form.
    /// </summary>
    public bool IsLibrary => Uri is not null && EnvironExtensions.IsLibraryFile(Uri.ToString());

    [DataConstructor]
    protected ProjectResource() { }
    
    protected ProjectResource(ProjectResource resource) : base(resource) { }
    
    public ProjectResource(Uri resourceUri) : base(resourceUri) { }
    
    public ProjectResource(Guid id, Uri resourceUri) : base(id, resourceUri) { }

    /// <summary>
    /// Succeeds only for a library whose URI is absolute and a file URI. A relative resource
    /// returns false with a null reference until it is converted through ToAbsoluteResources.
    /// </summary>
    public bool TryGetCompileReference(
      out CompileReference? reference
    )
    {
      if (IsLibrary && (Uri?.IsAbsoluteUri ?? false) && (Uri?.IsFile ?? false))
      {
        reference = CompileReference.FromPath(Uri.ToNormPath());
        return true;
      }

      reference = null;
      return false;
    }

    /// <summary>
    /// Uses the copy constructor, so a clone stays a ProjectResource rather than a plain
    /// LibraryResource.
    /// </summary>
    public override LibraryResource Clone()
    {
      return new ProjectResource(this);
    }
    
  }
  
  public class ProjectResourcesChangedEventArgs :
    LibraryResourceSet<ProjectResource>.EventArgs
  {
    public ProjectResourcesChangedEventArgs(
      Kinds changeKind, 
      ProjectResource resource
    ) : base(
      changeKind, 
      resource
    )
    {
      
    }
  }

  public class ProjectResources : LibraryResourceSet<ProjectResource>
  {
    public event ProjectResourcesChangedEventHandler? Changed;
    
    [DataConstructor]
    public ProjectResources() { }
    
    public ProjectResources(IEnumerable<ProjectResource> resources) 
      : base(resources) { }

    /// <summary>
    /// Returns a new set and leaves this one unchanged. Each item's ToRelativeResource result is
    /// cast back to ProjectResource.
    /// </summary>
    public ProjectResources ToRelativeResources(Uri projectUri)
    {
      var resources = new List<ProjectResource>();
      
      // Fetch all resources from
      // and add them to set
      foreach (var resource in m_resources)
      {
        resources.Add((ProjectResource)resource.ToRelativeResource(projectUri));
      }

      return new ProjectResources(resources);
    }

    public ProjectResources ToAbsoluteResources(Uri projectUri)
    {
      var resources = new List<ProjectResource>();
      
      // Fetch all resources from
      // and add them to set
      foreach (var resource in m_resources)
      {
        resources.Add((ProjectResource)resource.ToAbsoluteResource(projectUri));
      }

      return new ProjectResources(resources);
    }

    /// <summary>
    /// Lazy: m_resources is walked only when the result is enumerated, so the result reflects the
    /// set at that moment.
    /// </summary>
    public IEnumerable<ProjectResource> GetResourceLibraries()
    {
      foreach (var resource in m_resources)
      {
        if (resource.IsLibrary)
          yield return resource;
      }
    }

    /// <summary>
    /// Skips every resource that is not an absolute file library, as decided by
    /// TryGetCompileReference.
    /// </summary>
    public IEnumerable<CompileReference> GetCompileReferences()
    {
      foreach (var resource in m_resources)
      {
        if (resource.TryGetCompileReference(out var reference))
          yield return reference;
      }
    }

    /// <summary>
    /// Overrides the base factory, so items built from a bare URI are ProjectResource instances.
    /// </summary>
    protected override ProjectResource Create(Uri resourceUri)
    {
      return new ProjectResource(resourceUri);
    }

    /// <summary>
    /// Wraps the base change kind and resource in ProjectResourcesChangedEventArgs for Changed
    /// subscribers; nothing is raised when there are no subscribers.
    /// </summary>
    protected override void OnSetChanged(EventArgs args)
    {
      Changed?.Invoke(this, new ProjectResourcesChangedEventArgs(args.Kind, args.Resource));
    }
  }
}
