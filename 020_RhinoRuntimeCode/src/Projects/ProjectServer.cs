using System.Collections.Generic;

using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Testing;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Languages;

namespace Rhino.Runtime.Code.Projects
{
  /// <summary>
  /// Project server provides management of <strong>IProject</strong> instances including
  /// creation and preparation of run contexts.
  /// </summary>
  public abstract class ProjectServer : IProjectServer
  {
    /// <summary>
    /// Gets the server's identifier.
    /// </summary>
    public abstract ProjectServerIdentity Id { get; }

    /// <summary>
    /// Gets the platform that the server was created under.
    /// </summary>
    public abstract IPlatform Platform { get; }

    /// <summary>
    /// Gets an enumerable collection of code-source filters.
    /// </summary>
    public abstract IEnumerable<IStorageFilter> StorageFilters { get; }

    /// <summary>
    /// Creates a new project instance.
    /// </summary>
    public abstract IProject CreateProject();

    /// <summary>
    /// Creates a new project instance and attempts to load it from storage.
    /// </summary>
    /// <param name="storage">The storage backend to read from.</param>
    public virtual IProject CreateProject(IStorage storage)
    {
      // Storage is loaded into the fresh instance from the parameterless CreateProject before it is
      // handed to the caller, so overrides of CreateProject() decide the project type this
      // overload loads into.
      var result = CreateProject();
      result.Load(storage);
      // If Load throws, the exception propagates and no project is returned. A caller either gets
      // a loaded project or an exception.
      return result;
    }

    /// <summary>
    /// Gets an enumerable source of arguments based on an <strong>LanguageSpec</strong>.
    /// </summary>
    /// <param name="spec">The language spec to get arguments from.</param>
    public abstract IEnumerable<Param> GetArguments(LanguageSpec spec);

    /// <summary>
    /// Gets an enumerable source of arguments based on an <strong>IProject</strong> and a given
    /// <strong>Code</strong> code instance.
    /// </summary>
    /// <param name="project">The project to look for arguments on.</param>
    /// <param name="code">The code to look for arguments in.</param>
    public abstract IEnumerable<Param> GetArguments(IProject project, Code code);

    /// <summary>
    /// Attempts to populate a source running context from a language spec.
    /// </summary>
    /// <param name="spec">Language spec to use as a basis.</param>
    /// <param name="context">Context to populate with source.</param>
    public abstract bool TryPrepareContext(LanguageSpec spec, RunContext context);

    /// <summary>
    /// Attempts to populate a source running context from a project and a given
    /// <strong>Code</strong> code instance.
    /// </summary>
    /// <param name="project">Project to run in.</param>
    /// <param name="code">Code to run.</param>
    /// <param name="context">Context to populate with source.</param>
    public abstract bool TryPrepareContext(IProject project, Code code, RunContext context);

    /// <summary>
    /// Attempts to populate a source running context from tests library, and a given test id.
    /// </summary>
    /// <param name="tests">Tests library to run tests in.</param>
    /// <param name="test">Test to run.</param>
    /// <param name="context">Context to populate with source.</param>
    public abstract bool TryPrepareContext(IStoredTestsLibrary tests, StoredTest test, RunContext context);

    /// <summary>
    /// Attempts to invoke a logical <strong>endpoint</strong> using a given <strong>InvokeContext</strong>.
    /// The <strong>InvokeContext</strong> houses one or more <strong>RunContext</strong> instances, which enables
    /// this server to run code instances in sequence while passing outputted arguments of one run as input to
    /// arguments of subsequent runs.
    /// </summary>
    /// <param name="endpoint">Logical endpoint to invoke.</param>
    /// <param name="context">Context to pass arguments to and from.</param>
    public abstract bool TryInvoke(string endpoint, InvokeContext context);
  }
}
