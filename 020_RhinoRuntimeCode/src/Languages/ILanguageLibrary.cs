using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.LineSpecs;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Serving;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Languages;

/// <summary>
/// Libraries of this contract are serialized through the attributed serializer, so its keys must
/// stay in step with the members here.
/// </summary>
[DataSerializer(typeof(LanguageLibrarySerializer))]
public interface ILanguageLibrary
    : ILibrary
{
    /// <summary>
    /// Gets the name of the library.
    /// </summary>
    string Name { get; }

    /// <summary>
    /// Gets the language spec of the library.
    /// </summary>
    LanguageSpec LanguageSpec { get; }

    /// <summary>
    /// Restores the packages of the library using the
    /// specified options.
    /// </summary>
    IEnumerable<IPackage> RestorePackages(BuildOptions options);

    /// <summary>
    /// Restores the packages of the library using the
    /// specified options.
    /// </summary>
    IEnumerable<IPackage> RestorePackages(BuildOptions options, IProgress<ProgressReport> progress);

    /// <summary>
    /// Restores the packages of the library using the
    /// specified resolver.
    /// </summary>
    IEnumerable<IPackage> RestorePackages(IPathResolver resolver);

    /// <summary>
    /// Restores the packages of the library using the
    /// specified resolver.
    /// </summary>
    IEnumerable<IPackage> RestorePackages(IPathResolver resolver, IProgress<ProgressReport> progress);
        

    /// <summary>
    /// Tries to builds the library using the specified context which includes
    /// the run-time host which means you can start, execute, and query ouput
    /// from a developed script/plug-in/extension.
    /// </summary>
    bool TryBuild(LibraryBuildContext context, out CompileReference reference, out Diagnosis diagnosis);

    /// <summary>
    /// Builds the library using the specified context which includes
    /// the run-time host which means you can start, execute, and query ouput
    /// from a developed script/plug-in/extension.
    /// </summary>
    CompileReference Build(LibraryBuildContext context);
}
