/*
 * Holds the project servers keyed by their identity and answers which of them can read a given
 * storage, title or URI. Registration stores each identity once, and every query builds a new,
 * independent registry holding just the matching servers, so filters can be chained without
 * touching this one. The argument and context methods fan a request out to every server, or only
 * to those matching a spec, and merge the results. Project creation hands the storage to the first
 * server whose filters accept it.
 */
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Testing;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Projects
{
  public sealed class ProjectServerRegistry : SimpleRegistry<IProjectServer, ProjectServerIdentity, ProjectServerSpec, ProjectServerRegistry>
  {
    public ProjectServerRegistry() : base() { }

    /// <summary>
    /// Wraps an already filtered dictionary; the query methods use it to return their results as
    /// new registries.
    /// </summary>
    private ProjectServerRegistry(IDictionary<ProjectServerIdentity, IProjectServer> registry) : base(registry) { }

    #region Registration

    public override void Register(IProjectServer server)
    {
      // Registering an identity that is already present with a server of the same runtime type is
      // silently ignored: nothing is stored, logged or raised. A different type under the same
      // identity throws.
      if(m_registry.TryGetValue(server.Id, out IProjectServer? registeredServer))
      {
        if(server.GetType() != registeredServer.GetType())
        {
          throw new AlreadyRegisteredException($"Project Server with id {server.Id} is already registered");
        }
      }
      else
      {
        // The log entry and OnRegistered fire only for a first registration, so listeners see each
        // identity once.
        m_registry[server.Id] = server;
        RhinoCode.Logger.Info($"Project Server Registered: {server.Id}");
        OnRegistered(server);
      }
    }

    #endregion Registration

    #region Query

    public override ProjectServerRegistry WherePasses(ProjectServerSpec serverSpec)
    {
      if(serverSpec is null) { throw new ArgumentNullException(nameof(serverSpec)); }
      // Matching is done on the server ids rather than on the servers; keys stay unique because
      // they come from the existing dictionary.
      return new ProjectServerRegistry(m_registry.Values
        .Where(s => serverSpec.Matches(s.Id))
        .ToDictionary(s => s.Id));
    }

    public override ProjectServerRegistry WherePasses(Func<IProjectServer, bool> predicate)
    {
      if(predicate is null) { throw new ArgumentNullException(nameof(predicate)); }
      return new ProjectServerRegistry(m_registry.Values
        .Where(s => predicate(s))
        .ToDictionary(s => s.Id));
    }

    public override ProjectServerRegistry OfType<T>()
    {
      return new ProjectServerRegistry(m_registry.Values
        .Where(s => s is T)
        .ToDictionary(s => s.Id));
    }

    public ProjectServerRegistry WhereReads(Uri uri)
    {
      if(uri is null) { throw new ArgumentNullException(nameof(uri)); }
      // Only extension-based filters are consulted for a URI, so a server whose filters are all of
      // other kinds is never selected here, even if it would accept the storage made from that
      // URI.
      return new ProjectServerRegistry(m_registry.Values
        .Where(p => p.StorageFilters.OfType<IStorageExtensionFilter>().Any(sf => sf.Matches(uri)))
        .ToDictionary(s => s.Id));
    }

    public ProjectServerRegistry WhereReads(IStorage storage)
    {
      if(storage is null) { throw new ArgumentNullException(nameof(storage)); }
      // Unlike the URI overload, every storage filter is tried, whatever its kind.
      return new ProjectServerRegistry(m_registry.Values
        .Where(p => p.StorageFilters.Any(sf => sf.Matches(storage)))
        .ToDictionary(s => s.Id));
    }

    /// <summary>
    /// True as soon as any server has an extension filter matching the title; an empty registry
    /// gives false.
    /// </summary>
    public bool HasServerFor(string title)
    {
      return m_registry.Values.Any(p => p.StorageFilters.OfType<IStorageExtensionFilter>().Any(sf => sf.Matches(title)));
    }

    public bool HasServerFor(Uri uri)
    {
      return m_registry.Values.Any(p => p.StorageFilters.OfType<IStorageExtensionFilter>().Any(sf => sf.Matches(uri)));
    }

    public bool HasServerFor(IStorage storage)
    {
      return m_registry.Values.Any(p => p.StorageFilters.Any(sf => sf.Matches(storage)));
    }

    #endregion

    #region Getting Arguments

    /// <summary>
    /// Concatenates each server's parameters in the order Query yields the servers; duplicates
    /// across servers are kept.
    /// </summary>
    public IEnumerable<Param> GetArguments(LanguageSpec spec)
    {
      foreach(var item in Query())
      {
        foreach(var param in item.GetArguments(spec))
        {
          yield return param;
        }
      }
    }

    public IEnumerable<Param> GetArguments(IProject project, Code code)
    {
      foreach(var item in Query())
      {
        foreach(var param in item.GetArguments(project, code))
        {
          yield return param;
        }
      }
    }

    /// <summary>
    /// Because this is an iterator, a null serverSpec throws from WherePasses only on first
    /// enumeration, not at the call.
    /// </summary>
    public IEnumerable<Param> GetArguments(ProjectServerSpec serverSpec, LanguageSpec spec)
    {
      foreach(var item in WherePasses(serverSpec))
      {
        foreach(var param in item.GetArguments(spec))
        {
          yield return param;
        }
      }
    }

    public IEnumerable<Param> GetArguments(ProjectServerSpec serverSpec, IProject project, Code code)
    {
      foreach(var item in WherePasses(serverSpec))
      {
        foreach(var param in item.GetArguments(project, code))
        {
          yield return param;
        }
      }
    }

    #endregion Getting Arguments

    #region Context Setups

    /// <summary>
    /// Every server is called even after one fails, because &amp;= does not short-circuit; the
    /// result is true only if all succeed, and true when there are no servers. All servers write
    /// into the same context.
    /// </summary>
    public bool TryPrepareContext(LanguageSpec spec, RunContext context)
    {
      bool success = true;
      foreach(var server in Query()) { success &= server.TryPrepareContext(spec, context); }
      return success;
    }

    /// <summary>
    /// The out overloads start from a fresh RunContext(false, false) and otherwise behave like the
    /// overloads that take a caller's context.
    /// </summary>
    public bool TryPrepareContext(LanguageSpec spec, out RunContext context)
    {
      bool success = true;
      context = new RunContext(false, false);
      foreach(var server in Query()) { success &= server.TryPrepareContext(spec, context); }
      return success;
    }

    /// <summary>
    /// Filtering goes through WherePasses, so a null serverSpec throws ArgumentNullException before
    /// any server runs.
    /// </summary>
    public bool TryPrepareContext(ProjectServerSpec serverSpec, LanguageSpec spec, RunContext context)
    {
      bool success = true;
      foreach(var server in WherePasses(serverSpec)) { success &= server.TryPrepareContext(spec, context); }
      return success;
    }

    public bool TryPrepareContext(ProjectServerSpec serverSpec, LanguageSpec spec, out RunContext context)
    {
      bool success = true;
      context = new RunContext(false, false);
      foreach(var server in WherePasses(serverSpec)) { success &= server.TryPrepareContext(spec, context); }
      return success;
    }

    public bool TryPrepareContext(IProject project, Code code, RunContext context)
    {
      bool success = true;
      foreach(var server in Query()) { success &= server.TryPrepareContext(project, code, context); }
      return success;
    }

    public bool TryPrepareContext(IProject project, Code code, out RunContext context)
    {
      bool success = true;
      context = new RunContext(false, false);
      foreach(var server in Query()) { success &= server.TryPrepareContext(project, code, context); }
      return success;
    }

    public bool TryPrepareContext(ProjectServerSpec serverSpec, IProject project, Code code, RunContext context)
    {
      bool success = true;
      foreach(var server in WherePasses(serverSpec)) { success &= server.TryPrepareContext(project, code, context); }
      return success;
    }

    public bool TryPrepareContext(ProjectServerSpec serverSpec, IProject project, Code code, out RunContext context)
    {
      bool success = true;
      context = new RunContext(false, false);
      foreach(var server in WherePasses(serverSpec)) { success &= server.TryPrepareContext(project, code, context); }
      return success;
    }

    public bool TryPrepareContext(IStoredTestsLibrary tests, StoredTest test, RunContext context)
    {
      bool success = true;
      foreach(var server in Query()) { success &= server.TryPrepareContext(tests, test, context); }
      return success;
    }

    public bool TryPrepareContext(IStoredTestsLibrary tests, StoredTest test, out RunContext context)
    {
      bool success = true;
      context = new RunContext(false, false);
      foreach(var server in Query()) { success &= server.TryPrepareContext(tests, test, context); }
      return success;
    }

    public bool TryPrepareContext(ProjectServerSpec serverSpec, StoredTestsLibrary tests, StoredTest test, RunContext context)
    {
      bool success = true;
      foreach(var server in WherePasses(serverSpec)) { success &= server.TryPrepareContext(tests, test, context); }
      return success;
    }

    public bool TryPrepareContext(ProjectServerSpec serverSpec, StoredTestsLibrary tests, StoredTest test, out RunContext context)
    {
      bool success = true;
      context = new RunContext(false, false);
      foreach(var server in WherePasses(serverSpec)) { success &= server.TryPrepareContext(tests, test, context); }
      return success;
    }

    #endregion Context Setups

    public IProject CreateProject(IStorage storage)
    {
      // When several servers can read the storage, the first one the filtered registry yields
      // wins; when none can, ProjectServerNotFoundException is thrown.
      var server = WhereReads(storage).FirstOrDefault();
      if(server != null) { return server.CreateProject(storage); }

      throw new ProjectServerNotFoundException();
    }

    public IProject CreateProject(Uri uri)
    {
      // Resolves the URI to storage first and then picks a server by that storage, so all filter
      // kinds apply, unlike WhereReads(Uri).
      var storage = RhinoCode.StorageSites.CreateStorage(uri);
      return CreateProject(storage);
    }

    public bool TryCreateProject(IStorage storage, out IProject project)
    {
      project = null;
      // WhereReads runs outside the try block, so a null storage still throws; only failures
      // inside CreateProject are swallowed and reported as false with project left null.
      var server = WhereReads(storage).FirstOrDefault();
      if(server != null)
      {
        try
        {
          project = server.CreateProject(storage);
          return true;
        }
        catch { }
      }
      return false;
    }

    public bool TryCreateProject(Uri uri, out IProject project)
    {
      project = null;
      // The && stops at a failed storage lookup, leaving project null without consulting any
      // server.
      return RhinoCode.StorageSites.TryCreateStorage(uri, out IStorage storage) &&
             TryCreateProject(storage, out project);
    }
  }
}
