/*
 * Server that creates projects, either empty or from a storage, and exposes its platform and
 * storage filters. Arguments and run contexts are resolved from a bare language spec or from a
 * project and a code. A stored test from a tests library can also prepare a context. TryInvoke
 * calls a named endpoint.
 */
using System.Collections.Generic;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Spec;
using Rhino.Runtime.Code.Testing;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Projects;

public interface IProjectServer
{
    ProjectServerIdentity Id { get; }

    IPlatform Platform { get; }

    IEnumerable<IStorageFilter> StorageFilters { get; }

    IProject CreateProject();

    IProject CreateProject(IStorage storage);

    IEnumerable<Param> GetArguments(LanguageSpec spec);
    IEnumerable<Param> GetArguments(IProject project, Code code);

    bool TryPrepareContext(LanguageSpec spec, RunContext context);
    bool TryPrepareContext(IProject project, Code code, RunContext context);
    bool TryPrepareContext(IStoredTestsLibrary tests, StoredTest test, RunContext context);

    bool TryInvoke(string endpoint, InvokeContext context);
}
