/*
 * Finds package directives in the first lines of a code's text, turns each into a PackageSpecEntry
 * with its text range, and reports diagnostics for legacy or unparsable lines. It also computes
 * the entries that would have to be added so that a code asks for a given PackageSpecSet. Parsing
 * goes in two steps: the line text is split into an environs spec and a spec string, and then the
 * first registered environ that passes that spec turns the string into directives. PackageSpecSet
 * and PackageSpecEntrySet compare by a signature hashed from their members. PackageSpecEntrySet
 * also queries or restores packages for each entry into a CompilePackageSet, and
 * PackageSpecifierResult carries the entries and diagnostics for one code.
 */
#pragma warning disable IDE1006 // Naming Styles

using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Text;

#nullable enable
namespace Rhino.Runtime.Code.Environments
{
  public class PackageSpecifierByText : CodeSpecifierByText<PackageSpecifierResult>, ICodePackageSpecifier
  {
    /// <summary>
    /// Matches '#', optional whitespace, 'r', then whitespace. Parse uses it only as a last resort,
    /// to flag a line that looks like a directive when no environ could parse it.
    /// </summary>
    protected static readonly Regex s_specDirectiveFinder = new(@"^\#\s*r\s");
    /// <summary>
    /// Matches '// r' followed by whitespace or a colon. It only adds a legacy warning to lines
    /// that already parsed successfully.
    /// </summary>
    protected static readonly Regex s_specDirectiveLegacyFinder = new(@"^\/\/\s*r(\s+|:)");
    /// <summary>
    /// Accepts '//' or '#' before 'r nuget "..."' and captures the quoted text as spec.
    /// </summary>
    protected static readonly Regex s_specDirectiveLegacyNuGetFinder = new(@"^(\/\/|\#)\s*r\s+nuget\s+\""(?<spec>.+)\""");
    /// <summary>
    /// The environ prefix is optional, lazy and at least two characters long, and it must end in a
    /// colon followed by whitespace. So in '# r "C:\lib\a.dll"' the colon has no whitespace after
    /// it: environ stays empty and the whole path becomes spec.
    /// </summary>
    protected static readonly Regex s_environParser = new(@"^(\/\/|\#)\s*r\s+\""(?:(?<environ>.{2,}?)\:\s+)?(?<spec>.+)\""");
    /// <summary>
    /// Python's requirement comment, '# r: name==version, other', names Python packages.
    /// </summary>
    protected static readonly Regex s_pythonRequirementParser = new(@"^\#\s*r\s*:\s*(?<spec>.+)$");

    /// <summary>
    /// Uses the base class's default line limit for Parse.
    /// </summary>
    public PackageSpecifierByText() : base(PackageSpecifierResult.Empty)
    {
    }

    /// <summary>
    /// maxLines bounds how many lines Parse scans before it stops.
    /// </summary>
    public PackageSpecifierByText(int maxLines) : base(PackageSpecifierResult.Empty, maxLines)
    {
    }

    /// <summary>
    /// Uses the first registered package environ that passes the set's environs spec. With none,
    /// the result is Empty and no entries are proposed.
    /// </summary>
    public virtual PackageSpecifierResult Specify(ICode code, PackageSpecSet pkgSpecSet)
    {
      var environs = RhinoCode.PackageEnvirons.WherePasses(pkgSpecSet.EnvironsSpec).FirstOrDefault();
      if (environs is not null && TryCreatePackageSpecEntry(environs, code, pkgSpecSet, out var entries))
      {
        return new PackageSpecifierResult(code, entries);
      }
      return PackageSpecifierResult.Empty;
    }

    /// <summary>
    /// Same as the overload above, except the environ comes from the directive itself.
    /// </summary>
    public virtual PackageSpecifierResult Specify(ICode code, PackageSpecDirective directive)
    {
      if (TryCreatePackageSpecEntry(directive.Environs, code, directive.SpecSet, out var entries))
      {
        return new PackageSpecifierResult(code, entries);
      }
      return PackageSpecifierResult.Empty;
    }

    /// <summary>
    /// Each non-blank, trimmed line is tried in order: first the current syntax, then legacy NuGet,
    /// then the bare '# r' check. A line parsed in either form becomes an entry. The legacy forms
    /// also get an Error diagnostic, but their entry is still kept.
    /// </summary>
    protected override PackageSpecifierResult Parse(ICode code)
    {
      var specs = new HashSet<PackageSpecEntry>();
      var diags = new HashSet<Diagnostic>();

      var text = code.Text ?? string.Empty;
      var uri = code.Uri ?? StorageExtensions.EmptyUri;

      if (!string.IsNullOrWhiteSpace(text))
      {
        // Blank lines still advance lineNum, so m_maxlines counts raw lines from the start
        // position, not only directive lines.
        var lineNum = TextPosition.Start.LineNumber;
        foreach (var line in text.ToLinesLazy())
        {
          if (lineNum >= m_maxlines) break;

          if (!string.IsNullOrWhiteSpace(line))
          {
            var trimmedLine = line.Trim();
            if (this.TryParsePackageSpecsDirective(trimmedLine, out var directive, out var parseEx))
            {
              // Columns run from 1 to the trimmed length, so leading indentation is not reflected
              // in the range.
              var range = new TextRange(lineNum, 1, lineNum, trimmedLine.Length);
              specs.Add(new PackageSpecEntry(range, directive!));

              // Legacy directive detection
              if (s_specDirectiveLegacyFinder.IsMatch(trimmedLine))
              {
                diags.Add(new("RCODE_PKG02", DiagnosticSeverity.Error, "Legacy package specification. Using '# r' instead of '// r'",
                  new CodeReference(uri, lineNum)));
              }
            }
            else if (parseEx is not null)
            {
              diags.Add(new("RCODE_PKG01", DiagnosticSeverity.Error, parseEx.Message,
                new CodeReference(uri, lineNum)));
            }
            else if (TryParsePackageSpecsDirectiveLegacy(trimmedLine, out directive, out parseEx))
            {
              var range = new TextRange(lineNum, 1, lineNum, trimmedLine.Length);
              specs.Add(new PackageSpecEntry(range, directive!));
              // directive.Text is the NuGet environ's rendering of the parsed specs, so the
              // message shows the replacement text.
              diags.Add(new("RCODE_PKG02", DiagnosticSeverity.Error, $"Legacy package specification. Change to '{directive!.Text}'",
                new CodeReference(uri, lineNum)));
            }
            else if (parseEx is not null)
            {
              diags.Add(new("RCODE_PKG01", DiagnosticSeverity.Error, parseEx.Message,
                new CodeReference(uri, lineNum)));
            }
            else if (s_specDirectiveFinder.IsMatch(trimmedLine))
            {
              diags.Add(new("RCODE_PKG01", DiagnosticSeverity.Error, "Specified package manager is not available",
                new CodeReference(uri, lineNum)));
            }
          }
          lineNum++;
        }
      }

      var entries = new PackageSpecEntrySet(specs);
      return new PackageSpecifierResult(code, entries, diags);
    }

    /// <summary>
    /// Returns false with both outputs null when the line does not match either directive pattern.
    /// parseEx is set only when the environ itself failed.
    /// </summary>
    protected virtual bool TryParsePackageSpecsDirective(string line,
      out PackageSpecDirective? directive, out Exception? parseEx)
    {
      directive = null;
      parseEx = null;
      return TryParsePackageSpecsText(line, out var environSpec, out var pkgSpecText)
        && TryParsePackageSpecsDirective(environSpec, pkgSpecText, out directive, out parseEx);
    }

    protected bool TryCreatePackageSpecEntry(IEnvirons environs, ICode code, PackageSpecSet pkgSpecSet,
      [NotNullWhen(true)] out PackageSpecEntrySet? specEntries)
    {
      var specs = new HashSet<PackageSpecEntry>();

      var parsedEntries = Parse(code).Entries;
      // Parsed directives are assumed to carry a non-null Environs.
      var lastLocalEntry = parsedEntries.LastOrDefault(e => environs.Id.Matches(e.Directive.Environs!.Id))
        ?? parsedEntries.LastOrDefault();

      var parsedDirectives = parsedEntries.Select(s => s.Directive!).ToHashSet();
      var newDirectives = environs.GetDirectives(pkgSpecSet);

      // The null-conditional makes the whole left side null when there is no entry, so the
      // fallback position applies.
      var lineNum = lastLocalEntry?.Range.End.LineNumber + 1
        ?? code.GetDirectiveInsertCandidatePosition().LineNumber;
      foreach (var directive in newDirectives)
      {
        // A requested directive is skipped when any directive already in the code satisfies its
        // spec set. This keeps repeated calls from proposing duplicates.
        if (!parsedDirectives.Count.Equals(0)
          && parsedDirectives.Any(d => d.Satisfies(directive.SpecSet))) continue;

        // The end column is the directive text length plus one. It is computed for inserted text,
        // unlike the trimmed-length ranges in Parse.
        var range = new TextRange(lineNum, 1, lineNum, directive.Text.Length + 1);
        specs.Add(new PackageSpecEntry(range, directive));
        lineNum++;
      }

      specEntries = new PackageSpecEntrySet(specs);
      return true;
    }

    /// <summary>
    /// Parses the quoted spec under the NuGet environ family, then regenerates directives from
    /// NuGetEnvirons.User with the parsed spec set. The first result replaces the legacy directive.
    /// Only exceptions from the first step reach parseEx.
    /// </summary>
    protected static bool TryParsePackageSpecsDirectiveLegacy(string line,
      out PackageSpecDirective? directive, out Exception? parseEx)
    {
      directive = null;
      parseEx = null;
      if (s_specDirectiveLegacyNuGetFinder.Match(line) is { Success: true } nugetMatch)
      {
        var environSpec = new EnvironsSpec(NuGetEnvirons.User.Id.Taxon.Family);
        var pkgSpecText = nugetMatch.Groups["spec"].Value;
        if (TryParsePackageSpecsDirective(environSpec, pkgSpecText, out directive, out parseEx)
          && TryGetDirectives(NuGetEnvirons.User, directive!.SpecSet, out var directives, out var ex)
          && directives!.Length > 0)
        {
          directive = directives[0];
          return true;
        }
      }
      return false;
    }

    #region Parsers

    /// <summary>
    /// Returns false with a null parseEx when no registered environ passes environSpec, or when the
    /// environ yields zero directives.
    /// </summary>
    protected static bool TryParsePackageSpecsDirective(EnvironsSpec environSpec, string pkgSpecText,
      [NotNullWhen(true)] out PackageSpecDirective? directive, out Exception? parseEx)
    {
      directive = null;
      parseEx = null;
      var environs = RhinoCode.PackageEnvirons.WherePasses(environSpec).FirstOrDefault();
      if (environs is not null && TryGetDirectives(environs, pkgSpecText, out var directives, out parseEx)
        && directives!.Length > 0)
      {
        directive = directives[0];
        return true;
      }
      return false;
    }

    /// <summary>
    /// Wraps any exception from the environ into parseEx. An empty directive array still returns
    /// true, so callers check Length themselves.
    /// </summary>
    protected static bool TryGetDirectives(IEnvirons environs, string pkgSpecText,
      out PackageSpecDirective[]? directives, out Exception? parseEx)
    {
      directives = null;
      parseEx = null;
      try
      {
        var dirs = environs.GetDirectives(pkgSpecText);
        directives = dirs.ToArray();
        return true;
      }
      catch(Exception x)
      {
        parseEx = x;
      }
      return false;
    }

    /// <summary>
    /// Same contract as the string overload, but it builds directives from already-parsed
    /// PackageSpec values.
    /// </summary>
    protected static bool TryGetDirectives(IEnvirons environs, IEnumerable<PackageSpec> specs,
      out PackageSpecDirective[]? directives, out Exception? parseEx)
    {
      directives = null;
      parseEx = null;
      try
      {
        var dirs = environs.GetDirectives(specs);
        directives = dirs.ToArray();
        return true;
      }
      catch(Exception x)
      {
        parseEx = x;
      }
      return false;
    }

    /// <summary>
    /// Python's requirement comment is checked first. For example, '# r: a==1, b' maps to the
    /// Python family with spec 'a==1, b'. Otherwise the quoted form is required; a missing environ
    /// prefix defaults to the library-file family. The method returns false for a whitespace-only
    /// spec or an environ text that EnvironsSpec cannot parse.
    /// </summary>
    protected static bool TryParsePackageSpecsText(string line,
      [NotNullWhen(true)] out EnvironsSpec? environSpec,
      [NotNullWhen(true)] out string? pkgSpecText)
    {
      environSpec = null;
      pkgSpecText = null;

      if (string.IsNullOrEmpty(line)) return false;

      if (s_pythonRequirementParser.Match(line) is { Success: true } requirement)
      {
        environSpec = new EnvironsSpec(PythonEnvirons.User.Id.Taxon.OfFamily);
        pkgSpecText = requirement.Groups["spec"].Value;
        return true;
      }

      var directiveMatch = s_environParser.Match(line);
      if (directiveMatch.Success)
      {
        var environText = directiveMatch.Groups["environ"].Value;
        if (string.IsNullOrWhiteSpace(environText))
          environText = LibraryFileEnvirons.User.Id.Taxon.Family;

        var pkgSpecInput = directiveMatch.Groups["spec"].Value;
        if (string.IsNullOrWhiteSpace(pkgSpecInput))
        {
          return false;
        }
        else if (EnvironsSpec.TryParse(environText, out environSpec))
        {
          pkgSpecText = pkgSpecInput;
          return true;
        }
      }
      return false;
    }
    #endregion Parsers
  }

  /// <summary>
  /// An immutable list of package specs bound to an environs spec. Equality and hashing use only
  /// Signature, which covers the specs but not EnvironsSpec.
  /// </summary>
  public class PackageSpecSet : IReadOnlyCollection<PackageSpec>, IEquatable<PackageSpecSet>
  {
    protected readonly PackageSpec[] m_pkgSpecs;

    public PackageSpecSet(EnvironsSpec environSpec, PackageSpec pkgSpec)
    {
      if (environSpec is null)
        throw new ArgumentNullException(nameof(environSpec));
      if (pkgSpec is null)
        throw new ArgumentNullException(nameof(pkgSpec));

      m_pkgSpecs = [pkgSpec];
      EnvironsSpec = environSpec;
      Signature = ComputeSignature();
    }

    public PackageSpecSet(EnvironsSpec environSpec, IEnumerable<PackageSpec> pkgSpecs)
    {
      if (environSpec is null)
        throw new ArgumentNullException(nameof(environSpec));
      if (pkgSpecs is null)
        throw new ArgumentNullException(nameof(pkgSpecs));

      // ToHashSet drops specs that are equal by PackageSpec equality before they are stored.
      m_pkgSpecs = pkgSpecs.ToHashSet().ToArray();
      EnvironsSpec = environSpec;
      Signature = ComputeSignature();
    }

    public EnvironsSpec EnvironsSpec { get; protected set; } = EnvironsSpec.Any;

    public virtual int Count => m_pkgSpecs.Length;

    public string Signature { get; protected set; } = string.Empty;

    #region IEnumerable

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();

    public IEnumerator<PackageSpec> GetEnumerator()
    {
      foreach (var entry in m_pkgSpecs)
      {
        yield return entry;
      }
    }

    /// <summary>
    /// Unlike Contains, which needs an equal spec, this succeeds when any stored spec reports a
    /// match through PackageSpec.Matches.
    /// </summary>
    public virtual bool Matches(PackageSpec pkgSpec)
    {
      return m_pkgSpecs.Any(p => p.Matches(pkgSpec));
    }

    public virtual bool Contains(PackageSpec pkgSpec)
    {
      return m_pkgSpecs.Contains(pkgSpec);
    }
    #endregion IEnumerable

    #region Signature

    /// <summary>
    /// Concatenates each spec string in array order and hashes the UTF-8 bytes. An empty set gets
    /// an empty signature instead of a hash. Because the strings are joined with no separator, the
    /// signature depends on stored order.
    /// </summary>
    protected string ComputeSignature()
    {
      if (Count == 0) return string.Empty;

      var sb = new StringBuilder();
      foreach (var entry in m_pkgSpecs)
      {
        sb.Append(entry.ToPackageSpecString());
      }

      return StorageData.ComputeSignature(Encoding.UTF8.GetBytes(sb.ToString()));
    }
    #endregion Signature

    #region IEquatable

    /// <summary>
    /// Two sets with the same signature are equal even when they are distinct instances or carry
    /// different environs specs.
    /// </summary>
    public virtual bool Equals(PackageSpecSet? other)
    {
      if (other is null) return false;

      return Signature.Equals(other.Signature);
    }

    public override bool Equals(object? obj)
    {
      if (obj is null) return false;
      if (ReferenceEquals(this, obj)) return true;

      return Equals(obj as PackageSpecSet);
    }

    public override int GetHashCode()
    {
      return Signature.GetHashCode();
    }
    #endregion IEquatable
  }

  /// <summary>
  /// A set of directive entries found in, or proposed for, one code. Equality is by a signature
  /// hashed from the entries' own signatures.
  /// </summary>
  public class PackageSpecEntrySet : IReadOnlyCollection<PackageSpecEntry>, IEquatable<PackageSpecEntrySet>
  {
    protected readonly HashSet<PackageSpecEntry> m_entries;

    /// <summary>
    /// Leaves Signature as the empty string; Empty is built this way.
    /// </summary>
    protected PackageSpecEntrySet()
    {
      m_entries = new HashSet<PackageSpecEntry>();
    }

    public PackageSpecEntrySet(IEnumerable<PackageSpecEntry> pkgs)
    {
      // The collection expression fills a HashSet, so duplicate entries collapse.
      m_entries = [.. pkgs];
      Signature = ComputeSignature();
    }

    public PackageSpecEntrySet(PackageSpecEntrySet entrySet)
    {
      // Shares the same HashSet instance and signature as entrySet instead of copying them.
      m_entries = entrySet.m_entries;
      Signature = entrySet.Signature;
    }

    public string Signature { get; protected set; } = string.Empty;

    public virtual int Count => m_entries.Count;

    #region IEnumerable

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();

    public IEnumerator<PackageSpecEntry> GetEnumerator()
    {
      // The HashSet enumerator is a struct, so the cast boxes it into the interface.
      return (IEnumerator<PackageSpecEntry>) m_entries.GetEnumerator();
    }

    public virtual bool Contains(PackageSpecEntry item)
    {
      return m_entries.Contains(item);
    }

    /// <summary>
    /// Maps every entry to the packages its directive finds through resolver. The keys come from a
    /// HashSet, so Dictionary.Add never sees a duplicate.
    /// </summary>
    public virtual CompilePackageSet QueryPackages(IPathResolver resolver)
    {
      var results = new Dictionary<PackageSpecEntry, IPackage[]>();
      foreach (var entry in m_entries)
      {
        var pkgs = entry.Directive.QueryPackages(resolver).ToArray();
        results.Add(entry, pkgs);
      }

      return new CompilePackageSet(results);
    }

    public virtual CompilePackageSet QueryPackages(Code code, IPathResolver resolver)
    {
      var results = new Dictionary<PackageSpecEntry, IPackage[]>();
      foreach (var entry in m_entries)
      {
        var pkgs = entry.Directive.QueryPackages(code, resolver).ToArray();
        results.Add(entry, pkgs);
      }

      return new CompilePackageSet(results);
    }

    /// <summary>
    /// The public RestorePackages overloads all forward to the protected one below, passing a null
    /// code or progress where it is not given.
    /// </summary>
    public virtual CompilePackageSet RestorePackages(IPathResolver resolver)
    {
      return RestorePackages(resolver, code: null);
    }

    public virtual CompilePackageSet RestorePackages(IPathResolver resolver, IProgress<ProgressReport>? progress)
    {
      return RestorePackages(resolver, code: null, progress);
    }

    public virtual CompilePackageSet RestorePackages(Code? code, IPathResolver resolver)
    {
      return RestorePackages(resolver, code, progress: null);
    }

    public virtual CompilePackageSet RestorePackages(Code? code, IPathResolver resolver, IProgress<ProgressReport>? progress)
    {
      return RestorePackages(resolver, code, progress);
    }

    /// <summary>
    /// For each entry, takes the directive's target environ, optionally per code, and resolves its
    /// specs. The progress-reporting AddPackages is used only when progress was supplied. Entries
    /// that resolve to no specs still appear, with an empty package array.
    /// </summary>
    protected CompilePackageSet RestorePackages(IPathResolver resolver, Code? code = null, IProgress<ProgressReport>? progress = null)
    {
      var results = new Dictionary<PackageSpecEntry, IPackage[]>();
      var hasProgress = progress != null;
      foreach (var entry in m_entries)
      {
        var environ = entry.Directive.GetTargetEnviron(code);
        var specs = entry.Directive.ResolvePackageSpecs(resolver).ToArray();

        if (specs.Length > 0)
        {
          var pkgs = hasProgress
            ? environ.AddPackages(specs, progress!).ToArray()
            : environ.AddPackages(specs).ToArray();
          results.Add(entry, pkgs);
        }
        else
        {
          results.Add(entry, []);
        }
      }
      return new CompilePackageSet(results);
    }
    #endregion IEnumerable

    #region Signature

    /// <summary>
    /// Concatenates entry signatures in HashSet enumeration order and hashes them. An empty set
    /// yields an empty string.
    /// </summary>
    protected string ComputeSignature()
    {
      if (m_entries.Count == 0) return string.Empty;

      var sb = new StringBuilder();
      foreach (var entry in m_entries)
      {
        sb.Append(entry.Signature);
      }

      return StorageData.ComputeSignature(Encoding.UTF8.GetBytes(sb.ToString()));
    }
    #endregion Signature

    #region IEquatable

    /// <summary>
    /// Its signature is empty, so it equals any other set whose signature is also empty, such as
    /// one built from no entries.
    /// </summary>
    public static PackageSpecEntrySet Empty { get; } = new PackageSpecEntrySet();

    public virtual bool Equals(PackageSpecEntrySet? other)
    {
      if (other is null) return false;

      return Signature.Equals(other.Signature);
    }

    public override bool Equals(object? obj)
    {
      if (obj is null) return false;
      if (ReferenceEquals(this, obj)) return true;

      return Equals(obj as PackageSpecEntrySet);
    }

    public override int GetHashCode()
    {
      return Signature.GetHashCode();
    }
    #endregion IEquatable
  }

  /// <summary>
  /// Holds the entries and diagnostics produced for one code. Every constructor passes false to the
  /// base result.
  /// </summary>
  public class PackageSpecifierResult : CodeSpecifierResult
  {
    protected PackageSpecifierResult() : base(false)
    {
      // Entries and Diagnostics are never null, even on the empty result.
      Entries = new PackageSpecEntrySet(Array.Empty<PackageSpecEntry>());
      Diagnostics = [];
    }

    public PackageSpecifierResult(ICode code, IEnumerable<PackageSpecEntry> entries) : base(false, code)
    {
      Entries = new PackageSpecEntrySet(entries);
      Diagnostics = [];
    }

    public PackageSpecifierResult(ICode code, IEnumerable<PackageSpecEntry> entries, IEnumerable<Diagnostic> diagnostics) : base(false, code)
    {
      Entries = new PackageSpecEntrySet(entries);
      Diagnostics = new Diagnosis(diagnostics);
    }

    public PackageSpecifierResult(ICode code, IEnumerable<Diagnostic> diagnostics) : base(false, code)
    {
      // Reuses the shared PackageSpecEntrySet.Empty rather than allocating a new set.
      Entries = PackageSpecEntrySet.Empty;
      Diagnostics = new Diagnosis(diagnostics);
    }

    public PackageSpecifierResult(PackageSpecifierResult result, IEnumerable<PackageSpecEntry> entries) : base(result)
    {
      Entries = new PackageSpecEntrySet(entries);
      Diagnostics = [];
    }

    public PackageSpecifierResult(PackageSpecifierResult result, IEnumerable<PackageSpecEntry> entries, IEnumerable<Diagnostic> diagnostics) : base(result)
    {
      Entries = new PackageSpecEntrySet(entries);
      Diagnostics = new Diagnosis(diagnostics);
    }

    /// <summary>
    /// Shares the other result's entry set and diagnostics instead of copying them.
    /// </summary>
    public PackageSpecifierResult(PackageSpecifierResult result) : base(result)
    {
      Entries = result.Entries;
      Diagnostics = result.Diagnostics;
    }

    /// <summary>
    /// Built with no code; both Specify methods return it when no environ can be found or entries
    /// cannot be created.
    /// </summary>
    public static PackageSpecifierResult Empty { get; } = new PackageSpecifierResult();

    public PackageSpecEntrySet Entries { get; }

    public IEnumerable<Diagnostic> Diagnostics { get; }
  }
}
