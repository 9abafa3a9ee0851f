using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.LineSpecs;
using Rhino.Runtime.Code.Logging;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Spec;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Testing;

namespace Rhino.Runtime.Code.Languages;

/// <summary>
/// Language runtime that also acts as a package site for the references and packages it holds.
/// </summary>
public interface IRuntime
    :
    IPackageSite
{
    /// <summary>
    /// Culture the runtime uses; it is settable, so callers may change it at run time.
    /// </summary>
    CultureInfo CurrentCulture { get; set; }

    /// <summary>
    /// References are chosen per target framework; different frameworks may yield different sets.
    /// </summary>
    IEnumerable<CompileReference> GetReferences(TargetFramework framework);

    void AddReference(CompileReference reference);

    /// <summary>
    /// Returns a string for the added package; the code here does not fix its meaning.
    /// </summary>
    string AddPackage(RuntimePackage package);

    /// <summary>
    /// Reloads the runtime making it ready for development.
    /// </summary>
    /// <remarks>
    /// Since the app must have lived in Display modality most of the compilers would
    /// not of been used and hence can reload themselves to become ready for development though
    /// slower since no compilers are in memory.
    /// </remarks>
    void Reload();

    /// <summary>
    /// Resets the runtime; kept apart from Reload, which prepares it for development.
    /// </summary>
    void Reset();

    IEnumerable<Assembly> GetGeneratedAssemblies();
}
