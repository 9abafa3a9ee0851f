/*
 * Lists the kinds of completion items and declares two language library types, one deployed and
 * one compiled, each into a CompileReference.
 */
using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Text;
using Rhino.Runtime.Code.Serialization;

#pragma warning disable CS1591, CS1572, CS1573

namespace Rhino.Runtime.Code.Languages
{
  public enum CompletionKind
  {
    Class,
    Color,
    Constant,
    Constructor,
    Customcolor,
    Enum,
    EnumMember,
    Event,
    Field,
    File,
    Folder,
    Function,
    Interface,
    Issue,
    Keyword,
    Method,
    Module,
    Operator,
    Property,
    Reference,
    Snippet,
    Struct,
    Text,
    TypeParameter,
    Unit,
    User,
    Value,
    Variable,
  }

  public interface IDeployedLanguageLibrary
    : ILanguageLibrary, ILibrary, Serialization.ISerializable, IEquatable<ILibrary>
  {
    /// <summary>
    /// The Try form returns a bool with the reference and a Diagnosis as out values; Deploy returns
    /// the reference directly.
    /// </summary>
    bool TryDeploy(LibraryBuildContext context, out CompileReference deployed, out Diagnosis diagnosis);
    CompileReference Deploy(LibraryBuildContext context);
  }
  public interface ICompiledLanguageLibrary
    : ILanguageLibrary, ILibrary, Serialization.ISerializable, IEquatable<ILibrary>
  {
    /// <summary>
    /// Same Try and direct pair as deployment; references and sources are read through
    /// LibraryBuildOptions, while compiling takes a LibraryBuildContext.
    /// </summary>
    bool TryCompile(LibraryBuildContext context, out CompileReference compiled, out Diagnosis diagnosis);
    CompileReference Compile(LibraryBuildContext context);
    IEnumerable<CompileReference> GetReferences(LibraryBuildOptions options);
    IEnumerable<CompileSource> GetSources(LibraryBuildOptions options);
  }
}
#pragma warning restore CS1591, CS1572, CS1573
