using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Editing;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Execution.Debugging;
using Rhino.Runtime.Code.Execution.Hosting;
using Rhino.Runtime.Code.Execution.Reflection;
using Rhino.Runtime.Code.Execution.Scripting;
using Rhino.Runtime.Code.LineSpecs;
using Rhino.Runtime.Code.Logging;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Projects;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Serving;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Testing;
using Encoder = Rhino.Runtime.Code.Execution.Encoder;
using RestApi = Rhino.Runtime.Code.Execution.RestApi;

namespace Rhino.Runtime.Code.Languages;

/// <summary>
/// Contract for one scripting language; equality is declared so languages can be compared as values
/// rather than by reference.
/// </summary>
public interface ILanguage :
    IEquatable<ILanguage>
{
    /// <summary>
    /// The identity of the language.
    /// </summary>
    LanguageIdentity Id { get; }

    /// <summary>
    /// The queryable capabilities of the language.
    /// </summary>
    LanguageCapabilities Capabilities { get; }

    /// <summary>
    /// The queryable status of the language.
    /// </summary>
    ILanguageStatus Status { get; }

    /// <summary>
    /// The queryable specifier(s) of the language.
    /// </summary>
    IEnumerable<ILanguageSpecifier> Specifiers { get; }

    /// <summary>
    /// Queries the language for its <see cref="LanguageSpec"/>
    /// of a code.
    /// </summary>
    LanguageSpec QuerySpec(ICode code);

    /// <summary>
    /// Tries to query a language for its <see cref="LanguageSpec"/>
    /// of a code.
    /// </summary>
    bool TryQuerySpecs(ICode code, out LanguageSpec spec);

    /// <summary>
    /// Creates a language specific code.
    /// </summary>
    Code CreateCode();

    /// <summary>
    /// Creates a language specific code with an identifier.
    /// </summary>
    Code CreateCode(Guid id);

    /// <summary>
    /// Creates a language specific code with the given source <paramref name="text"/>.
    /// </summary>
    Code CreateCode(string text);

    /// <summary>
    /// Creates a language specific code with the given identifier and source <paramref name="text"/>.
    /// </summary>
    Code CreateCode(Guid id, string text);

    /// <summary>
    /// Creates a language specific code with the given <paramref name="uri"/>.
    /// </summary>
    Code CreateCode(Uri uri);

    /// <summary>
    /// Creates a language specific code with the given <paramref name="uri"/> and serializer.
    /// </summary>
    Code CreateCode(Uri uri, ICodeStorageSerializer serializer);

    /// <summary>
    /// Creates a language specific code with the given identifier and <paramref name="uri"/>.
    /// </summary>
    Code CreateCode(Guid id, Uri uri);

    /// <summary>
    /// Creates a language specific code with the given identifier, <paramref name="uri"/>, and serializer.
    /// </summary>
    Code CreateCode(Guid id, Uri uri, ICodeStorageSerializer serializer);

    /// <summary>
    /// Creates a language specific code with the given <paramref name="storage"/>.
    /// </summary>
    Code CreateCode(IStorage storage);

    /// <summary>
    /// Creates a language specific code with the given <paramref name="storage"/> and serializer.
    /// </summary>
    Code CreateCode(IStorage storage, ICodeStorageSerializer serializer);

    /// <summary>
    /// Creates a language specific code with the given identifier and <paramref name="storage"/>.
    /// </summary>
    Code CreateCode(Guid id, IStorage storage);

    /// <summary>
    /// Creates a language specific code with the given identifier, <paramref name="storage"/>, and serializer.
    /// </summary>
    Code CreateCode(Guid id, IStorage storage, ICodeStorageSerializer serializer);

    /// <summary>
    /// Creates a language specific code with a given identifier and storage state.
    /// </summary>
    Code CreateCode(Guid id, StorageState storageState);

    /// <summary>
    /// Creates a language specific code with a given identifier and storage state.
    /// </summary>
    Code CreateCode(Guid id, StorageState storageState, ICodeStorageSerializer serializer);

    /// <summary>
    /// Creates a language specific code with a given stage storage holding the source.
    /// </summary>
    Code CreateCode(StageStorage stageStorage);

    /// <summary>
    /// Creates a language specific code with a given identifier and stage storage holding the source.
    /// </summary>
    Code CreateCode(Guid id, StageStorage stageStorage);


    /// <summary>
    /// Instantiates a stored library from the storage.
    /// </summary>
    LanguageStoredLibrary CreateLibrary(Uri uri);

    /// <summary>
    /// Instantiates a source library from the string.
    /// </summary>
    LanguageSourceLibrary CreateLibrary(string name);

    /// <summary>
    /// The runtime for the language.
    /// </summary>
    IRuntime Runtime { get; }

    /// <summary>
    /// The environs for the language.
    /// </summary>
    IEnvirons Environs { get; }

    /// <summary>
    /// The support for the language.
    /// </summary>
    /// <remarks>
    /// This returns null when the language does not support source code services,
    /// such as compiling the library.
    /// </remarks>
    ISupport Support { get; }
}
