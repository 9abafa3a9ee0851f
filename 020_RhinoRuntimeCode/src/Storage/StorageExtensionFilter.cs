using System.Linq;

namespace Rhino.Runtime.Code.Storage;

using System;
using System.Linq;
using System.Collections;
using System.Collections.Generic;

using Languages;
using Projects;
using Shell.Versions;

/// <summary>
/// Storage extension filter class.
/// </summary>
/// <seealso cref="Rhino.Runtime.Code.Storage.StorageFilter" />
/// <seealso cref="Rhino.Runtime.Code.Storage.IStorageExtensionFilter" />
public class StorageExtensionFilter
    : StorageFilter,
        IStorageExtensionFilter
{
    #region Private Fields

    /// The string wildcard.
    protected const string STR_WILDCARD = "*";

    #endregion

    #region Boundary Filters

    /// <summary>
    /// Gets the storage extension filter for any type file.
    /// </summary>
    /// <param name="description"></param>
    /// <returns></returns>
    public static IStorageExtensionFilter AnyFile(string description = null)
    {
        // The wildcard is stored as given, and HasExtension accepts it before any suffix test, so
        // this filter matches every storage whose title or URI is not blank. Only a null
        // description falls back to the default. An empty or blank one reaches the base
        // constructor and throws.
        return new StorageExtensionFilter(
            description: description ?? "Any (*.*)",
            extension: STR_WILDCARD);
    }

    /// <summary>
    /// Gets the storage extension filter containing extension filters from a given language entry
    /// </summary>
    /// <param name="entry"></param>
    /// <param name="description"></param>
    /// <returns></returns>
    public static IStorageExtensionFilter AnyOfLanguages(LanguageRegistryEntry entry
        , string description = null)
    {
        // Merge throws ArgumentException when the entry's specifiers hold no extension filter,
        // because the merged filter would have no extensions.
        return Merge(OfLanguage(entry), description);
    }

    /// <summary>
    /// Gets the storage extension filter containing extension filters from a given enumerable of language entries
    /// </summary>
    /// <param name="entries"></param>
    /// <param name="description"></param>
    /// <returns></returns>
    public static IStorageExtensionFilter AnyOfLanguages(IEnumerable<LanguageRegistryEntry> entries
            , string description = null)
    {
        // An empty sequence, or entries whose specifiers hold no extension filter, makes Merge
        // throw.
        return Merge(OfLanguages(entries), description);
    }

    /// <summary>
    /// Gets the storage extension filter containing extension filters from a given enumerable of languages
    /// </summary>
    /// <param name="languages"></param>
    /// <param name="description"></param>
    /// <returns></returns>
    public static IStorageExtensionFilter AnyOfLanguages(IEnumerable<ILanguage> languages
            , string description = null)
    {
        return Merge(OfLanguages(languages), description);
    }

    /// <summary>
    /// Gets the storage extension filter containing extension filters from a given language 
    /// </summary>
    /// <param name="language"></param>
    /// <param name="description"></param>
    /// <returns></returns>
    public static IStorageExtensionFilter AnyOfLanguage(ILanguage language
            , string description = null)
    {
        // Unlike the other overloads, the default description names the language. For example, an
        // Id.Name of "Python" gives "Any Python (*.*)".
        return Merge(OfLanguage(language),
            description ?? "Any " + language.Id.Name + " (*.*)");
    }

    /// <summary>
    /// Gets the storage extension filter containing extension filters from a given enumerable of servers
    /// </summary>
    /// <param name="servers"></param>
    /// <param name="description"></param>
    /// <returns></returns>
    public static IStorageExtensionFilter AnyOfServers(IEnumerable<IProjectServer> servers
            , string description = null)
    {
        // Servers contribute their StorageFilters, not language specifiers. With none of extension
        // type, Merge throws.
        return Merge(OfServers(servers), description);
    }

    /// <summary>
    /// Gets the storage extension filter containing extension filters from a given server 
    /// </summary>
    /// <param name="server"></param>
    /// <param name="description"></param>
    /// <returns></returns>
    public static IStorageExtensionFilter AnyOfServer(IProjectServer server
            , string description = null)
    {
        // Throws through Merge when the server has no extension filter.
        return Merge(OfServer(server), description);
    }

    #endregion

    #region Merge Filters

    /// <summary>
    /// Gets all extensions from all filters
    /// </summary>
    /// <param name="filters"></param>
    /// <param name="description"></param>
    /// <returns></returns>
    public static IStorageExtensionFilter Merge(
        IEnumerable<IStorageExtensionFilter> filters
        , string description = null)
    {
        // Only null selects this default. A blank description passes through, and the base
        // constructor rejects it.
        if (description == null)
        {
            description = "Any Language (*.*)";
        }

        // The set drops repeats across filters, so two filters that both list "py" give one "py".
        // The set compares case-sensitively and the constructor lowers afterwards, so "PY" and
        // "py" both survive and become "py" twice. Matching is unaffected. Set order is not
        // guaranteed, which matters to Equals because it compares sequences.
        var extensions = new HashSet<string>();

        foreach (var filter in filters)
        {
            foreach (var ext in filter.Extensions)
            {
                extensions.Add(ext);
            }
        }

        // With nothing collected, the constructor throws ArgumentException, so merging an empty
        // sequence fails rather than yielding an empty filter. If any source holds the wildcard,
        // the merged filter matches everything.
        return new StorageExtensionFilter(
            description: description,
            extensions: extensions);
    }

    #endregion

    #region Language Filters

    /// <summary>
    /// Gets the extension filters for all file extensions of an enumerable of language entries
    /// </summary>
    /// <param name="entries"></param>
    /// <returns></returns>
    public static IEnumerable<IStorageExtensionFilter>
            OfLanguages(IEnumerable<LanguageRegistryEntry> entries)
        => entries.SelectMany(l => { return l.Specifiers.OfType<IStorageExtensionFilter>(); });

    /// <summary>
    /// Gets the extension filters for all file extensions of an enumerable of languages
    /// </summary>
    /// <param name="languages"></param>
    /// <returns></returns>
    public static IEnumerable<IStorageExtensionFilter>
            OfLanguages(IEnumerable<ILanguage> languages)
        => languages.SelectMany(l => { return l.Specifiers.OfType<IStorageExtensionFilter>(); });
    
    /// <summary>
    /// Gets the extension filters for all file extensions of a language entry
    /// </summary>
    /// <param name="entry"></param>
    /// <returns></returns>
    public static IEnumerable<IStorageExtensionFilter>
            OfLanguage(LanguageRegistryEntry entry)
        => entry.Specifiers.OfType<IStorageExtensionFilter>();

    /// <summary>
    /// Gets the extension filters for all file extensions of a language.
    /// </summary>
    /// <param name="language"></param>
    /// <returns></returns>
    public static IEnumerable<IStorageExtensionFilter>
            OfLanguage(ILanguage language)
        => language.Specifiers.OfType<IStorageExtensionFilter>();
    #endregion

    #region Server Filters

    /// <summary>
    /// Filters for servers
    /// </summary>
    /// <param name="servers"></param>
    /// <returns></returns>
    public static IEnumerable<IStorageExtensionFilter>
            OfServers(IEnumerable<IProjectServer> servers)
        => servers.SelectMany(l => { return l.StorageFilters.OfType<IStorageExtensionFilter>(); });

    /// <summary>
    /// Gets all extension filters of a server
    /// </summary>
    /// <param name="server"></param>
    /// <returns></returns>
    public static IEnumerable<IStorageExtensionFilter>
            OfServer(IProjectServer server)
        => server.StorageFilters.OfType<IStorageExtensionFilter>();

    #endregion

    #region Language Optionals

    /// <summary>
    /// Gets all the language extension filters that pass the spec, and the storage filters of those languages
    /// </summary>
    /// <param name="spec"></param>
    /// <param name="description"></param>
    /// <returns></returns>
    public static IEnumerable<IStorageFilter> LoadAnyOfLanguage(LanguageSpec spec
            , string description = null)
    {
        // The result is the merged filter first, then every specifier of each passing entry.
        // Extensions can therefore appear both merged and individually.
        var extEntries = RhinoCode.Languages
                .QueryRegistered()
                .WherePasses(spec);

        // Merge runs now and throws when no passing entry has an extension filter.
        var extFilter = Merge(OfLanguages(extEntries), description
            );

        // extEntries is enumerated again here, but only when the returned sequence is read, since
        // Concat and SelectMany are deferred.
        return new IStorageFilter[] { extFilter }
                    .Concat(extEntries.SelectMany(e => e.Specifiers));
    }

    #endregion

    /// <summary>
    /// Gets the extensions supported by the filter.
    /// </summary>
    public IEnumerable<string> Extensions { get; }

    /// <summary>
    /// Initializes a new instance of the <see cref="StorageExtensionFilter" /> class.
    /// </summary>
    /// <param Name="description">The description.</param>
    /// <param Name="extension">The extension.</param>
    public StorageExtensionFilter(string description, string extension)
        : base(description, readOnly: false)
    {
        // This overload keeps the extension's case as given. Matching ignores case, but Equals
        // compares extensions case-sensitively, so "PY" here differs from "py" from the list
        // constructors.
        this.Extensions = new[] { extension };
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="StorageExtensionFilter" /> class.
    /// </summary>
    /// <param Name="description">The description.</param>
    /// <param Name="readOnly">if set to <c>true</c> [read only].</param>
    /// <param Name="extension">The extension.</param>
    public StorageExtensionFilter(string description, bool readOnly, string extension)
        : base(description, readOnly)
    {
        // Same rule as the single-extension overload: case is kept as given.
        this.Extensions = new[] { extension };
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="StorageExtensionFilter" /> class.
    /// </summary>
    /// <param Name="description">The description.</param>
    /// <param Name="extensions">The extensions.</param>
    /// <exception cref="System.ArgumentException">extensions</exception>
    public StorageExtensionFilter(string description, IEnumerable<string> extensions)
        : base(description, readOnly: false)
    {
        // Extensions are lowered with the current culture and stored without a leading dot,
        // because HasExtension adds it. ToArray snapshots the source, so later changes to it do
        // not reach the filter. A null element throws here.
        var extensionArray = extensions
            .Select(e => e.ToLower())
            .ToArray();

        // The check runs after materializing, because the input may be a lazy sequence whose
        // emptiness is known only once it is read.
        if (extensionArray.Length == 0)
        {
            throw new ArgumentException("extensions");
        }

        this.Extensions = extensionArray;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="StorageExtensionFilter" /> class.
    /// </summary>
    /// <param Name="description">The description.</param>
    /// <param Name="readOnly">if set to <c>true</c> [read only].</param>
    /// <param Name="extensions">The extensions.</param>
    /// <exception cref="System.ArgumentException">extensions</exception>
    public StorageExtensionFilter(string description, bool readOnly, IEnumerable<string> extensions)
        : base(description, readOnly)
    {
        // Same lowering, snapshot and empty-input rules as the overload without readOnly.
        var extensionArray = extensions
            .Select(e => e.ToLower())
            .ToArray();

        if (extensionArray.Length == 0)
        {
            throw new ArgumentException("extensions");
        }

        this.Extensions = extensionArray;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="StorageExtensionFilter" /> class.
    /// </summary>
    /// <param Name="description">The description.</param>
    /// <param Name="extensions">The extensions.</param>
    public StorageExtensionFilter(string description, params string[] extensions)
        : this(description, extensions.AsEnumerable())
    {
        // nop
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="StorageExtensionFilter" /> class.
    /// </summary>
    /// <param Name="description">The description.</param>
    /// <param Name="readOnly">if set to <c>true</c> [read only].</param>
    /// <param Name="extensions">The extensions.</param>
    public StorageExtensionFilter(string description, bool readOnly, params string[] extensions)
        : this(description, readOnly, extensions.AsEnumerable())
    {
        // nop
    }
    
    /// <summary>
    /// Initializes a new instance of the <see cref="StorageExtensionFilter" /> class.
    /// </summary>
    /// <param Name="filter">The filter.</param>
    public StorageExtensionFilter(StorageExtensionFilter filter)
        : base(filter)
    {
        // base(filter) runs first and throws ArgumentNullException for a null filter before
        // Extensions is read. ToArray gives the copy its own array.
        this.Extensions = filter.Extensions.ToArray();
    }

    /// <summary>
    /// Determines whether the specified storage matches.
    /// </summary>
    /// <param Name="storage">The storage.</param>
    /// <returns><c>true</c> if the specified storage matches; otherwise, <c>false</c>.</returns>
    public override bool Matches(IStorage storage)
    {
        // The title is tried first, then the URI, and a match on either is enough. A storage whose
        // title lacks the extension can still match through its URI.
        return this.Matches(storage.Title) || this.Matches(storage.Uri);
    }

    /// <summary>
    /// Determines whether this instance matches with the specified title.
    /// </summary>
    /// <param Name="title">The title.</param>
    /// <returns><c>true</c> if the specified title matches; otherwise, <c>false</c>.</returns>
    public bool Matches(string title)
    {
        // Null or blank titles never match, even for the wildcard filter.
        if (string.IsNullOrWhiteSpace(title))
        {
            return false;
        }

        // Matching is by suffix including the dot: "tool.py" matches "py", "tool.py3" does not,
        // and a bare "py" does not. A dot file such as ".gitignore" matches "gitignore" because
        // the whole name is the suffix.
        return this.Extensions.Any(e =>
            HasExtension(e, title.ToString().ToLower()));
    }

    /// <summary>
    /// Determines whether this instance of <see cref="StorageExtensionFilter"/> matches with the 
    /// specified <see cref="Uri" />.
    /// </summary>
    /// <param Name="uri">The URI.</param>
    /// <returns><c>true</c> if the specified URI matches; otherwise, <c>false</c>.</returns>
    public bool Matches(Uri uri)
    {
        if (uri == null)
        {
            return false;
        }

        // The whole URI string is tested, so one ending in a query or fragment, such as
        // "file.py?v=1", does not match "py".
        return this.Extensions.Any(e =>
            HasExtension(e, uri.ToString().ToLower()));
    }

    #region Private Static Helpers

    /// <summary>
    /// Determines whether [has extension] [the specified extension].
    /// </summary>
    /// <param Name="extension">The extension.</param>
    /// <param Name="text">The text.</param>
    /// <returns>
    ///   <c>true</c> if [has extension] [the specified extension]; otherwise, <c>false</c>.
    /// </returns>
    private static bool HasExtension(string extension, string text)
    {
        // The wildcard is checked before the suffix test, so "*" is never treated as a literal
        // extension.
        if (extension == StorageExtensionFilter.STR_WILDCARD)
        {
            return true;
        }

        // The comparison ignores case, so the stored case of an extension does not affect
        // matching.
        return text.EndsWith("." + extension, StringComparison.OrdinalIgnoreCase);
    }

    #endregion

    #region IEquatable<IStorageFilter> Implementation

    /// <inheritdoc/>
    public override bool Equals(IStorageFilter other)
    {
        // Equality rests only on the extensions, compared in order and case-sensitively.
        // Description and read-only flag are ignored. YamlFile and YmlFile share a description yet
        // are unequal, and ["py","cs"] differs from ["cs","py"].
        var withExtensions = other as IStorageExtensionFilter;
        return
            withExtensions != null &&
            this.Extensions.SequenceEqual(withExtensions.Extensions);
    }

    /// <inheritdoc/>
    public override bool Equals(object obj)
    {
        // A null object is unequal, even though Equals(IStorageFilter) would also reject it.
        if (obj == null)
        {
            return false;
        }

        // The same instance is equal without comparing extensions.
        if (object.ReferenceEquals(this, obj))
        {
            return true;
        }

        // Any object that is not an extension filter becomes null here and compares unequal.
        return this.Equals(obj as IStorageExtensionFilter);
    }

    /// <inheritdoc/>
    public override int GetHashCode()
    {
        // The hash is taken from the extensions in order, matching what Equals compares.
        unchecked
        {
            int hash = 17;
            foreach (var ext in this.Extensions)
            {
                hash = hash * 31 + (ext?.GetHashCode() ?? 0);
            }
            return hash;
        }
    }

    #endregion

    #region Application Configuration Filters

    /// <summary>
    /// Gets the python file filter.
    /// </summary>
    /// <value>The python file.</value>
    public static StorageExtensionFilter PythonFile { get; } =
            new StorageExtensionFilter(
                description: "Python (*.py)",
                extension: "py");

    /// <summary>
    /// Gets the python 2 file filter.
    /// </summary>
    /// <value>The python 2 file.</value>
    public static StorageExtensionFilter Python2File { get; } =
            new StorageExtensionFilter(
                description: "Python 2 (*.py2)",
                extension: "py2");

    /// <summary>
    /// Gets the python 3 file filter.
    /// </summary>
    /// <value>The python 3 file.</value>
    public static StorageExtensionFilter Python3File { get; } =
            new StorageExtensionFilter(
                description: "Python 3 (*.py3)",
                extension: "py3");

    /// <summary>
    /// Gets the Python 2 file filters.
    /// </summary>
    /// <value>The python 2 file filters.</value>
    public static IEnumerable<StorageExtensionFilter> Python2FileFilters { get; } =
            new[] { StorageExtensionFilter.PythonFile, StorageExtensionFilter.Python2File };

    /// <summary>
    /// Gets the Python 3 file filters.
    /// </summary>
    /// <value>The python 3 file filters.</value>
    public static IEnumerable<StorageExtensionFilter> Python3FileFilters { get; } =
            new[] { StorageExtensionFilter.PythonFile, StorageExtensionFilter.Python3File };

    /// <summary>
    /// Gets the C# file filter.
    /// </summary>
    /// <value>The C# file.</value>
    public static StorageExtensionFilter CSharpFile { get; } =
            new StorageExtensionFilter(
                description: "C# (*.cs)",
                extension: "cs");

    /// <summary>
    /// Gets the C# script file filter.
    /// </summary>
    /// <value>The C# csx file.</value>
    public static StorageExtensionFilter CSharpScriptFile { get; } =
            new StorageExtensionFilter(
                description: "C# Script (*.csx)",
                extension: "csx");

    /// <summary>
    /// Gets the C# file filters.
    /// </summary>
    /// <value>The C# file filters.</value>
    public static IEnumerable<StorageExtensionFilter> CSharpFileFilters { get; } =
            new[] { StorageExtensionFilter.CSharpFile, StorageExtensionFilter.CSharpScriptFile };

    /// <summary>
    /// Gets the Visual Basic file filter.
    /// </summary>
    /// <value>The Visual Basic file.</value>
    public static StorageExtensionFilter VisualBasicFile { get; } =
            new StorageExtensionFilter(
                description: "VisualBasic (*.vb)",
                extension: "vb");

    /// <summary>
    /// Gets the Visual Basic file filters.
    /// </summary>
    /// <value>The Visual Basic file filters.</value>
    public static IEnumerable<StorageExtensionFilter> VisualBasicFileFilters { get; } =
            new[] { StorageExtensionFilter.VisualBasicFile };

    /// <summary>
    /// Gets the markdown file filter.
    /// </summary>
    /// <value>The markdown file.</value>
    public static StorageExtensionFilter MarkdownFile { get; } =
            new StorageExtensionFilter(
                description: "Markdown (*.md)",
                extension: "md");

    /// <summary>
    /// Gets the markdown file filters.
    /// </summary>
    /// <value>The markdown file filters.</value>
    public static IEnumerable<StorageExtensionFilter> MarkdownFileFilters { get; } =
            new[] { StorageExtensionFilter.MarkdownFile };

    /// <summary>
    /// Gets the plain text file filter.
    /// </summary>
    /// <value>The plain text file.</value>
    public static StorageExtensionFilter PlainTextFile { get; } =
            new StorageExtensionFilter(
                description: "Plain Text (*.txt)",
                extension: "txt");

    /// <summary>
    /// Gets the plain text file filters.
    /// </summary>
    /// <value>The plain text file filters.</value>
    public static IEnumerable<StorageExtensionFilter> PlainTextFileFilters { get; } =
            new[] { StorageExtensionFilter.PlainTextFile };

    /// <summary>
    /// Gets the JSON file filter.
    /// </summary>
    /// <value>The JSON file.</value>
    public static StorageExtensionFilter JSONFile { get; } =
            new StorageExtensionFilter(
                description: "JSON (*.json)",
                extension: "json");

    /// <summary>
    /// Gets the JSON file filters.
    /// </summary>
    /// <value>The JSON file filters.</value>
    public static IEnumerable<StorageExtensionFilter> JSONFileFilters { get; } =
            new[] { StorageExtensionFilter.JSONFile };

    /// <summary>
    /// Gets the yaml file filter.
    /// </summary>
    /// <value>The yaml file.</value>
    public static StorageExtensionFilter YamlFile { get; } =
            new StorageExtensionFilter(
                description: "Yaml (*.yaml)",
                extension: "yaml");

    /// <summary>
    /// Gets the yml file filter.
    /// </summary>
    /// <value>The yml file.</value>
    public static StorageExtensionFilter YmlFile { get; } =
            new StorageExtensionFilter(
                description: "Yaml (*.yml)",
                extension: "yml");

    /// <summary>
    /// Gets the yml file filters.
    /// </summary>
    /// <value>The yml file filters.</value>
    public static IEnumerable<StorageExtensionFilter> YamlFileFilters { get; } =
            new[] { StorageExtensionFilter.YamlFile, StorageExtensionFilter.YmlFile };

    /// <summary>
    /// Gets the xml file filter.
    /// </summary>
    /// <value>The XML file.</value>
    public static StorageExtensionFilter XmlFile { get; } =
            new StorageExtensionFilter(
                description: "XML (*.xml)",
                extension: "xml");

    /// <summary>
    /// Gets the xml filters.
    /// </summary>
    /// <value>The XML file filters.</value>
    public static IEnumerable<StorageExtensionFilter> XmlFileFilters { get; } =
            new[] { StorageExtensionFilter.XmlFile };

    /// <summary>
    /// Gets the ini file filter.
    /// </summary>
    /// <value>The ini file.</value>
    public static StorageExtensionFilter IniFile { get; } =
            new StorageExtensionFilter(
                description: "Ini (*.ini)",
                extension: "ini");

    /// <summary>
    /// Gets the ini filters.
    /// </summary>
    /// <value>The ini file filters.</value>
    public static IEnumerable<StorageExtensionFilter> IniFileFilters { get; } =
            new[] { StorageExtensionFilter.IniFile };

    #endregion

    #region Git File Filters

    /// <summary>
    /// Gets the git attributes file filter.
    /// </summary>
    /// <value>The git attributes file.</value>
    public static StorageExtensionFilter GitAttributesFile { get; } =
            new StorageExtensionFilter(
                description: "Git Attributes (*.gitattributes)",
                extension: "gitattributes");

    /// <summary>
    /// Gets the gitconfig file filter.
    /// </summary>
    /// <value>The gitconfig file.</value>
    public static StorageExtensionFilter GitConfigFile { get; } =
            new StorageExtensionFilter(
                description: "Git Config (*.gitconfig)",
                extension: "gitconfig");

    /// <summary>
    /// Gets the gitignore file filter.
    /// </summary>
    /// <value>The gitignore file.</value>
    public static StorageExtensionFilter GitIgnoreFile { get; } =
            new StorageExtensionFilter(
                description: "Git Ignore (*.gitignore)",
                extension: "gitignore");

    /// <summary>
    /// Gets the gitmodules file filter.
    /// </summary>
    /// <value>The gitmodules file.</value>
    public static StorageExtensionFilter GitModulesFile { get; } =
            new StorageExtensionFilter(
                description: "Git Modules (*.gitmodules)",
                extension: "gitmodules");

    /// <summary>
    /// Gets the gitkeep file filter.
    /// </summary>
    /// <value>The gitkeep file.</value>
    public static StorageExtensionFilter GitKeepFile { get; } =
            new StorageExtensionFilter(
                description: "Git Keep (*.gitkeep)",
                extension: "gitkeep");

    /// <summary>
    /// Gets the gitmessage file filter.
    /// </summary>
    /// <value>The gitmessage file.</value>
    public static StorageExtensionFilter GitMessageFile { get; } =
            new StorageExtensionFilter(
                description: "Git Message (*.gitmessage)",
                extension: "gitmessage");

    /// <summary>
    /// Gets all git dot file filters.
    /// </summary>
    /// <value>The git dot file filters.</value>
    public static IEnumerable<StorageExtensionFilter> GitDotFileFilters { get; } =
            new[]
            {
                StorageExtensionFilter.GitAttributesFile,
                StorageExtensionFilter.GitConfigFile,
                StorageExtensionFilter.GitIgnoreFile,
                StorageExtensionFilter.GitModulesFile,
                StorageExtensionFilter.GitKeepFile,
                StorageExtensionFilter.GitMessageFile
            };


    #endregion
}
