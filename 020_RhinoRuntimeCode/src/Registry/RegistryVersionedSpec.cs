using System;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Registry
{
  /// <summary>
  /// Registry version specification.
  /// </summary>
  public class RegistryVersionedSpec : RegistrySpec
  {
    /// <summary>
    /// Gets the version of the specification.
    /// </summary>
    public SpecVersion Version { get; protected set; } = SpecVersion.Any;

    /// <summary>
    /// Versioned specification object deserialization constructor.
    /// </summary>
    [DataConstructor]
    protected RegistryVersionedSpec()
    {
    }

    /// <summary>
    /// Constructs a new versioned specification.
    /// </summary>
    public RegistryVersionedSpec(SpecTaxonomy taxonomy, SpecVersion version) : base(taxonomy)
    {
      // A null version is rejected; pass SpecVersion.Any for an unconstrained version.
      if (version == null) throw new ArgumentNullException("version");
      Version = version;
    }

    /// <summary>
    /// Constructs a new versioned specification.
    /// </summary>
    public RegistryVersionedSpec(SpecTaxonomy taxonomy, Version version) : base(taxonomy)
    {
      if (version == null) throw new ArgumentNullException("version");
      // System.Version reports -1 for an unset build or revision, so new Version(1, 2) becomes the
      // spec 1.2.*.
      Version = new SpecVersion(version);
    }

    /// <summary>
    /// Constructs a new versioned specification.
    /// </summary>
    public RegistryVersionedSpec(string taxonomy) : this((SpecTaxonomy)taxonomy, SpecVersion.Any)
    {
    }

    /// <summary>
    /// Constructs a new versioned specification.
    /// </summary>
    public RegistryVersionedSpec(string taxonomy, SpecVersion version) : this((SpecTaxonomy)taxonomy, version)
    {
    }

    /// <summary>
    /// Constructs a new versioned specification.
    /// </summary>
    public RegistryVersionedSpec(string taxonomy, Version version) : base(taxonomy)
    {
      // Same conversion as above: unset build or revision parts of the System.Version become
      // wildcards.
      if (version == null) throw new ArgumentNullException("version");
      Version = new SpecVersion(version);
    }

    /// <summary>
    /// Constructs a new versioned specification.
    /// </summary>
    public RegistryVersionedSpec(string taxonomy, string version) : this((SpecTaxonomy)taxonomy, (SpecVersion)version)
    {
    }

    /// <summary>
    /// Compares the specifications.
    /// </summary>
    /// <param name="left">Left spec-instance.</param>
    /// <param name="right">Right spec-instance.</param>
    public static bool operator !=(RegistryVersionedSpec left, RegistryVersionedSpec right)
      => !(left == right);

    /// <summary>
    /// Compares the specifications.
    /// </summary>
    /// <param name="left">Left spec-instance.</param>
    /// <param name="right">Right spec-instance.</param>
    public static bool operator ==(RegistryVersionedSpec left, RegistryVersionedSpec right)
    {
      // Two nulls are equal, and a null never equals a non-null spec.
      if (left is null)
        return right is null;

      return left.Equals(right);
    }

    /// <summary>
    /// Compares two versioned specifications.
    /// </summary>
    /// <param name="left">The left versioning.</param>
    /// <param name="right">The right versioning.</param>
    public static bool operator >(RegistryVersionedSpec left, RegistryVersionedSpec right)
    {
      // Null sorts below every spec, so null > x is always false and x > null is true for any
      // non-null x.
      if (left is null) return false;
      if (right is null) return !(left is null);

      var taxon = left.Taxon.CompareTo(right.Taxon);
      var version = left.Version.CompareTo(right.Version);

      return 0 < taxon || 0 == taxon && 0 < version;
    }

    /// <summary>
    /// Compares two versioned specifications.
    /// </summary>
    /// <param name="left">The left versioning.</param>
    /// <param name="right">The right versioning.</param>
    public static bool operator <(RegistryVersionedSpec left, RegistryVersionedSpec right)
    {
      if (right is null) return false;
      if (left is null) return !(right is null);

      var taxon = left.Taxon.CompareTo(right.Taxon);
      var version = left.Version.CompareTo(right.Version);

      return 0 > taxon || 0 == taxon && 0 > version;
    }

    /// <summary>
    /// Compares two versioned specifications.
    /// </summary>
    /// <param name="left">The left versioning.</param>
    /// <param name="right">The right versioning.</param>
    public static bool operator >=(RegistryVersionedSpec left, RegistryVersionedSpec right)
    {
      // null >= null is true, and null >= x is false for any non-null x.
      if (left is null) return right is null;
      if (right is null) return true;

      var taxon = left.Taxon.CompareTo(right.Taxon);
      var version = left.Version.CompareTo(right.Version);

      return 0 < taxon || 0 == taxon && 0 <= version;
    }

    /// <summary>
    /// Compares two versioned specifications.
    /// </summary>
    /// <param name="left">The left versioning.</param>
    /// <param name="right">The right versioning.</param>
    public static bool operator <=(RegistryVersionedSpec left, RegistryVersionedSpec right)
    {
      // Mirrors >=: null <= anything is true, and x <= null holds only when x is null.
      if (right is null) return left is null;
      if (left is null) return true;

      var taxon = left.Taxon.CompareTo(right.Taxon);
      var version = left.Version.CompareTo(right.Version);

      return 0 > taxon || 0 == taxon && 0 >= version;
    }

    /// <summary>
    /// Whether the specification matches another "filter".
    /// </summary>
    /// <param name="other">Specification to test against.</param>
    public override bool Matches(RegistrySpec other)
    {
      if (base.Matches(other))
      {
        // Against a filter that carries no version, a base match is enough and this spec's version
        // is ignored.
        var otherVersioned = other as RegistryVersionedSpec;
        if (otherVersioned is null) return true;
        return Version.Matches(otherVersioned.Version);
      }

      return false;
    }

    /// <summary>
    /// Sort comparison operation.
    /// </summary>
    /// <param name="other">Specification to test against.</param>
    public override int CompareTo(RegistrySpec other)
    {
      // Null sorts before any spec.
      if (other is null) return 1;

      var result = base.CompareTo(other);
      if (result == 0)
      {
        // A non-versioned spec with an equal base compares as 0, whatever this spec's version.
        var otherVersioned = other as RegistryVersionedSpec;
        if (otherVersioned != null)
          return Version.CompareTo(otherVersioned.Version);
      }

      return result;
    }

    /// <summary>
    /// Override equals method.
    /// </summary>
    /// <param name="other">Specification to test against.</param>
    public override bool Equals(RegistrySpec other)
    {
      if (base.Equals(other))
      {
        // Same rule as Matches: when the other spec carries no version, only the base comparison
        // counts.
        var otherVersioned = other as RegistryVersionedSpec;
        if (otherVersioned is null) return true;
        return Version.Equals(otherVersioned.Version);
      }

      return false;
    }

    /// <summary>
    /// Whether this specification is equal to another.
    /// </summary>
    /// <param name="obj">Other object to test against.</param>
    public override bool Equals(object obj) => base.Equals(obj);

    /// <summary>
    /// Hash code for specification.
    /// </summary>
    public override int GetHashCode() => Taxon.GetHashCode();

    /// <summary>
    /// String representation of specification.
    /// </summary>
    public override string ToString() => $"{Taxon.Id}@{Version}";

    /// <summary>
    /// Attempts to parse a versioned specification from a string representation.
    /// </summary>
    /// <param name="spec">String representation of specification.</param>
    /// <param name="taxonomy">Parsed specification taxonomy.</param>
    /// <param name="version">Parsed specification version.</param>
    protected static bool TryParse(string spec, out SpecTaxonomy taxonomy, out SpecVersion version)
    {
      taxonomy = null;
      version = null;

      // spec must not be null, because Trim throws NullReferenceException. The string is scanned
      // from the end so a version suffix is split off before the taxonomy.
      spec = spec.Trim();
      var tax = string.Empty;
      var ver = string.Empty;
      var numericVersion = false;
      var parseMode = 0;

      // default is taxonomy
      foreach (var c in spec.Reverse())
      {
        switch (c)
        {
          case ':':
          case '@':
            // '@' or ':' ends the version. Once in taxonomy mode these separators are dropped, not
            // kept.
            if (parseMode == 0 || parseMode == 2) parseMode = 4;
            break;

          case '-':
          case ' ':
            if (parseMode == 0) { parseMode = 2; ver = string.Empty; }
            else if (parseMode == 2) parseMode = 4;
            break;

          case '.':
            // A dot seen before any version means there is no version, and the dot stays in the
            // taxonomy.
            if (parseMode == 0) { parseMode = 4; tax = $"{c}{tax}"; }
            else if (parseMode == 2) ver = $"{c}{ver}";
            else if (parseMode == 4) tax = $"{c}{tax}";
            break;

          case '*':
            // A trailing '*' starts a wildcard version, as in "pkg@*".
            if (parseMode == 0) { parseMode = 2; ver = $"{c}{string.Empty}"; }
            else if (parseMode == 2) ver = $"{c}{ver}";
            else if (parseMode == 4) tax = $"{c}{tax}";
            break;

          default:

            if (char.IsDigit(c))
            {
              // continue skips the mode-2 line below, which would otherwise prepend the same digit
              // twice. numericVersion records that the version began with a digit.
              if (parseMode == 0) { parseMode = 2; ver = $"{c}{string.Empty}"; numericVersion = true; continue; }
              if (parseMode == 2) ver = $"{c}{ver}";
              if (parseMode == 4) tax = $"{c}{tax}";
            }
            else if (char.IsLetter(c))
            {
              // Trailing letters are held as a candidate version. In version mode, a letter marks
              // where the taxonomy begins.
              if (parseMode == 0) ver = $"{c}{ver}";
              else if (parseMode == 2) { parseMode = 4; tax = $"{c}{tax}"; }
              else if (parseMode == 4) tax = $"{c}{tax}";
            }

            // Any other character, such as '_' or '/', is dropped in every mode.
            break;
        }
      }

      // Trailing letters that do not form a version belong to the taxonomy and are appended back.
      // "a.b" scans as tax "a." and ver "b", then becomes taxonomy "a.b". "rhino" becomes taxonomy
      // "rhino" with any version.
      if (!numericVersion && !SpecVersion.TryParse(ver, out var _))
      {
        tax += ver;
        ver = string.Empty;
      }

      return TryParse(tax, ver, out taxonomy, out version);
    }

    private static bool TryParse(string taxon, string versn, out SpecTaxonomy taxonomy, out SpecVersion version)
    {
      version = null;
      // A taxonomy that fails to parse fails the whole spec and leaves version null.
      if (!SpecTaxonomy.TryParse(taxon, out taxonomy))
        return false;

      // A blank version means any version. Otherwise the version must parse, or the result is
      // false.
      version = SpecVersion.Any;
      var vers = versn;
      if (string.IsNullOrWhiteSpace(vers))
        return true;

      return SpecVersion.TryParse(vers, out version);
    }

    /// <summary>
    /// Read data from a reader object.
    /// </summary>
    /// <param name="reader">Reader object to read data from.</param>
    public override void Read(IReader reader)
    {
      base.Read(reader);
      // A blank stored version reads back as Any. A malformed one throws RegistryException from
      // the explicit cast.
      Version = (SpecVersion)reader.ReadString("version");
    }

    /// <summary>
    /// Writes data to a writer object.
    /// </summary>
    /// <param name="writer">Writer object to write data into.</param>
    public override void Write(IWriter writer)
    {
      base.Write(writer);
      // Id keeps '*' for wildcards, such as "1.2.*" or "*.*.*", so Read restores the same parts
      // through the explicit cast.
      writer.WriteString("version", Version.Id);
    }

    /// <summary>
    /// Version specification.
    /// </summary>
    public sealed class SpecVersion : RegistryProperty<int>
    {
      /// <summary>
      /// Wildcard marker held in a part slot. Any negative input part is also turned into this
      /// value.
      /// </summary>
      const int partAny = -1;
      /// <summary>
      /// Passed as the "previous" part for Major. Since it is not the wildcard, any major passes
      /// the ordering check.
      /// </summary>
      const int MAJOR_INIT = 0;

      readonly Version m_version;

      /// <summary>
      /// Takes the first run of digits in a token, so "2beta" reads as 2 and "v3" as 3.
      /// </summary>
      static readonly Regex s_partPattern = new Regex("(?<part>[0-9]+)", RegexOptions.IgnoreCase);

      /// <summary>
      /// Try to parse a version to a specification.
      /// </summary>
      /// <param name="ver">Version to parse.</param>
      /// <param name="version">A successfully parsed version, otherwise null.</param>
      /// <returns>
      /// True if the string can be parsed into parts that each are a number or
      /// a wildcard and are valid in sequence; otherwise false.
      /// </returns>
      public static bool TryParse(string ver, out SpecVersion version)
      {
        version = null;
        if (!TryGetParts(ver, out var parts, out _))
          return false;

        // Also rejects a specific part after a wildcard, such as "1.*.3". The explicit string cast
        // throws RegistryException for the same input.
        if (!TryCheckParts(partAny, parts[0], parts[1], parts[2], parts[3], out _))
          return false;

        version = new SpecVersion(parts[0], parts[1], parts[2], parts[3]);
        return true;
      }

      /// <summary>
      /// This version specification's identifier.
      /// </summary>
      public sealed override string Id { get; }

      /// <summary>
      /// This version specification's normalized identifier; eg. 1.2
      /// </summary>
      public sealed override string NormalizedId { get; }

      /// <summary>
      /// The major version.
      /// </summary>
      public int Major => m_parts[0];

      /// <summary>
      /// The minor version.
      /// </summary>
      public int Minor => m_parts[1];

      /// <summary>
      /// The patch version.
      /// </summary>
      public int Patch => m_parts[2];

      /// <summary>
      /// The build version.
      /// </summary>
      public int Build => m_parts[3];

      /// <summary>
      /// Any-version specification.
      /// </summary>
      public static SpecVersion Any { get; } = new SpecVersion();

      /// <summary>
      ///  Constructs a version of any version, eg. *.*.*
      /// </summary>
      public SpecVersion() : base(4, partAny)
      {
        // All four parts are wildcards: Id "*.*.*", NormalizedId "*", ToVersion 0.0.
        m_version = GetVersion();
        Id = GetId();
        NormalizedId = GetNormalizedId();
      }

      /// <summary>
      /// Constructs a version with specific major version, though any minor version, eg. 0.*.*
      /// </summary>
      /// <param name="major">The major version.</param>
      public SpecVersion(int major) : base(4, partAny, major)
      {
        // Major never fails this check. A negative major is stored as a wildcard.
        if (TryCheckPart(m_partAny, "Major", m_parts[0], MAJOR_INIT, out var normalized, out var errorMsg))
          m_parts[0] = normalized;
        else
          throw new RegistryException(errorMsg);

        m_version = GetVersion();
        Id = GetId();
        NormalizedId = GetNormalizedId();
      }

      /// <summary>
      /// Constructs a version with specific major and minor version, though any patch version, eg. 0.0.*
      /// </summary>
      /// <param name="major">The major version.</param>
      /// <param name="minor">The minor version.</param>
      public SpecVersion(int major, int minor) : base(4, partAny, major, minor)
      {
        if (TryCheckPart(m_partAny, "Major", m_parts[0], MAJOR_INIT, out var normalized, out var errorMsg))
          m_parts[0] = normalized;
        else
          throw new RegistryException(errorMsg);

        // Checked after Major is normalized, so major -5 becomes a wildcard first and a minor of 2
        // is then rejected with RegistryException.
        if (TryCheckPart(m_partAny, "Minor", m_parts[1], m_parts[0], out normalized, out errorMsg))
          m_parts[1] = normalized;
        else
          throw new RegistryException(errorMsg);

        m_version = GetVersion();
        Id = GetId();
        NormalizedId = GetNormalizedId();
      }

      /// <summary>
      /// Constructs a version with specific major, minor and patch version; eg. 0.0.0.*
      /// </summary>
      /// <param name="major">The major version.</param>
      /// <param name="minor">The minor version.</param>
      /// <param name="patch">The patch version.</param>
      public SpecVersion(int major, int minor, int patch) : base(4, partAny, major, minor, patch)
      {
        if (TryCheckPart(m_partAny, "Major", m_parts[0], MAJOR_INIT, out var normalized, out var errorMsg))
          m_parts[0] = normalized;
        else
          throw new RegistryException(errorMsg);

        if (TryCheckPart(m_partAny, "Minor", m_parts[1], m_parts[0], out normalized, out errorMsg))
          m_parts[1] = normalized;
        else
          throw new RegistryException(errorMsg);

        // Patch must be a wildcard whenever Minor is.
        if (TryCheckPart(m_partAny, "Patch", m_parts[2], m_parts[1], out normalized, out errorMsg))
          m_parts[2] = normalized;
        else
          throw new RegistryException(errorMsg);

        m_version = GetVersion();
        Id = GetId();
        NormalizedId = GetNormalizedId();
      }

      /// <summary>
      /// Constructs a version with specific major, minor, patch and build version; eg. 0.0.0.0
      /// </summary>
      /// <param name="major">The major version.</param>
      /// <param name="minor">The minor version.</param>
      /// <param name="patch">The patch version.</param>
      /// <param name="build">The build version.</param>
      public SpecVersion(int major, int minor, int patch, int build) : base(4, partAny, major, minor, patch, build)
      {
        if (TryCheckPart(m_partAny, "Major", m_parts[0], MAJOR_INIT, out var normalized, out var errorMsg))
          m_parts[0] = normalized;
        else
          throw new RegistryException(errorMsg);

        if (TryCheckPart(m_partAny, "Minor", m_parts[1], m_parts[0], out normalized, out errorMsg))
          m_parts[1] = normalized;
        else
          throw new RegistryException(errorMsg);

        if (TryCheckPart(m_partAny, "Patch", m_parts[2], m_parts[1], out normalized, out errorMsg))
          m_parts[2] = normalized;
        else
          throw new RegistryException(errorMsg);

        // Build must be a wildcard whenever Patch is.
        if (TryCheckPart(m_partAny, "Build", m_parts[3], m_parts[2], out normalized, out errorMsg))
          m_parts[3] = normalized;
        else
          throw new RegistryException(errorMsg);

        m_version = GetVersion();
        Id = GetId();
        NormalizedId = GetNormalizedId();
      }

      /// <summary>
      /// Constructs a specification based on a .NET version.
      /// </summary>
      /// <param name="version">The version to inherit from.</param>
      public SpecVersion(Version version) : base(4, partAny, version.Major, version.Minor, version.Build, version.Revision)
      {
        // System.Version's Build fills Patch and its Revision fills Build, and their -1 for unset
        // becomes a wildcard. A null version throws NullReferenceException before this body runs.
        if (TryCheckPart(m_partAny, "Major", m_parts[0], MAJOR_INIT, out var normalized, out var errorMsg))
          m_parts[0] = normalized;
        else
          throw new RegistryException(errorMsg);

        if (TryCheckPart(m_partAny, "Minor", m_parts[1], m_parts[0], out normalized, out errorMsg))
          m_parts[1] = normalized;
        else
          throw new RegistryException(errorMsg);

        if (TryCheckPart(m_partAny, "Patch", m_parts[2], m_parts[1], out normalized, out errorMsg))
          m_parts[2] = normalized;
        else
          throw new RegistryException(errorMsg);

        if (TryCheckPart(m_partAny, "Build", m_parts[3], m_parts[2], out normalized, out errorMsg))
          m_parts[3] = normalized;
        else
          throw new RegistryException(errorMsg);

        m_version = GetVersion();
        Id = GetId();
        NormalizedId = GetNormalizedId();
      }

      /// <summary>
      /// This version specification, but for the specific major version.
      /// </summary>
      public SpecVersion OfMajor => new SpecVersion(Major);

      /// <summary>
      /// This version specification, but for the specific major and minor version.
      /// </summary>
      public SpecVersion OfMajorAndMinor => new SpecVersion(Major, Minor);

      /// <summary>
      /// Comparison routine for equalililty.
      /// </summary>
      /// <param name="left">The left part to compare.</param>
      /// <param name="right">The right part to compare.</param>
      protected override int CompareParts(int left, int right) => left.CompareTo(right);

      /// <summary>
      /// Converts this specification to a .NET version.
      /// </summary>
      public Version ToVersion() => m_version;

      /// <summary>
      /// Explicit conversion operation from string to version.
      /// </summary>
      /// <param name="version">String version to convert from.</param>
      public static explicit operator SpecVersion(string version)
      {
        // Null or blank input gives Any rather than an exception.
        if (string.IsNullOrWhiteSpace(version))
          return SpecVersion.Any;

        // The four-part constructor validates the order and throws RegistryException for input
        // like "1.*.3".
        if (TryGetParts(version, out var parts, out var errorMsg))
          return new SpecVersion(parts[0], parts[1], parts[2], parts[3]);

        throw new RegistryException(errorMsg);
      }

      /// <summary>
      /// Ensures that this version specification has a 'specific' major version number; eg. 0.1.2 - The Major (0) is 'specific'.
      /// </summary>
      public void EnsureSpecific()
      {
        // Only Major is checked, so 1.*.* passes.
        if (Major != partAny) return;
        throw new Exception("Major must be specific");
      }

      /// <summary>
      /// Get the current base-hashing code.
      /// </summary>
      /// <returns></returns>
      public override int GetHashCode() => Major.GetHashCode();

      /// <summary>
      /// String converstion.
      /// </summary>
      public override string ToString()
      {
        var sb = new StringBuilder();

        sb.Append(Major == partAny ? "*" : Major.ToString());
        sb.Append('.');
        sb.Append(Minor == partAny ? "*" : Minor.ToString());
        if (Patch > 0)
        {
          sb.Append('.');
          sb.Append(Patch);

          if (Build > 0)
          {
            sb.Append('.');
            sb.Append(Build);
          }
        }

        return sb.ToString();
      }

      private Version GetVersion()
      {
        // System.Version has no wildcard, so a wildcard major or minor becomes 0. A wildcard patch
        // gives a two-part version and a wildcard build a three-part one: 1.*.*.* gives 1.0, and
        // 1.2.3.* gives 1.2.3.
        var major = Major == partAny ? 0 : Major;
        var minor = Minor == partAny ? 0 : Minor;

        if (Patch >= 0)
          return Build >= 0 ? new Version(major, minor, Patch, Build) : new Version(major, minor, Patch);

        return new Version(major, minor);
      }

      private string GetId()
      {
        var sb = new StringBuilder();

        var index = 0;
        var maximumIndex = 3;
        var hasBuild = Build >= 0;
        foreach (int part in m_parts)
        {
          sb.Append(part.Equals(m_partAny) ? "*" : part.ToString());
          if (index < maximumIndex)
          {
            if (index == maximumIndex - 1 && !hasBuild)
              break;
            sb.Append('.');
          }

          index++;
        }

        return sb.ToString();
      }

      /// <summary>
      /// Drops wildcard suffixes: "1.2.*" becomes "1.2", and "*.*.*" becomes "*".
      /// </summary>
      private string GetNormalizedId() => Id.Replace(".*", string.Empty);

      private static bool TryCheckParts(int partAny, int major, int minor, int patch, int build, out string errorMsg)
      {
        // Same chain as the constructors, applied to parsed parts without building an instance.
        // Each part is checked against the normalized part before it.
        if (!TryCheckPart(partAny, "Major", major, MAJOR_INIT, out var normalizedMajor, out errorMsg))
          return false;

        major = normalizedMajor;

        if (!TryCheckPart(partAny, "Minor", minor, major, out var normalizedMinor, out errorMsg))
          return false;

        minor = normalizedMinor;

        if (!TryCheckPart(partAny, "Patch", patch, minor, out var normalizedPatch, out errorMsg))
          return false;

        patch = normalizedPatch;

        if (!TryCheckPart(partAny, "Build", build, patch, out var normalizedBuild, out errorMsg))
          return false;

        return true;
      }

      private static bool TryCheckPart(int partAny, string name, int value, int previous, out int normalized, out string errorMsg)
      {
        normalized = 0;
        errorMsg = null;

        // A specific part may not follow a wildcard, so "1.*.3" fails on Patch.
        if (previous == partAny && value != partAny)
        {
          errorMsg = $"{name} value can not be more stringent than previous filter";
          return false;
        }

        // Any negative value, not just -1, becomes the wildcard.
        normalized = value > -1 ? value : partAny;
        return true;
      }

      private static bool TryGetParts(string version, out int[] parts, out string errorMsg)
      {
        parts = null;
        errorMsg = null;

        // Blank input fails here. The explicit cast handles blank as Any before calling this.
        if (string.IsNullOrWhiteSpace(version))
        {
          errorMsg = "Null or empty version";
          return false;
        }

        version = version.Trim();
        // Parts missing from the string stay wildcards, so "1.2" yields 1.2.*.*.
        parts = new[] { partAny, partAny, partAny, partAny };

        var tokens = version.Split('.');
        // "1.2.3.4.5" is rejected.
        if (tokens.Length > 4)
        {
          errorMsg = "Version can only have 4 parts";
          return false;
        }

        for (var i = 0; i < tokens.Length; i++)
        {
          if (i >= parts.Length) break;

          var part = tokens[i];
          // "-1" is matched before the regex, which would otherwise read its digits as 1.
          if ("*" == part || "-1" == part) continue; // any wildcard

          var pmatch = s_partPattern.Match(part);
          // An empty token such as in "1..2", a token without digits, or a number too large for
          // int fails here.
          if (pmatch.Success && int.TryParse(pmatch.Groups["part"].Value, out var pvalue))
            parts[i] = pvalue;
          else
          {
            errorMsg = $"{part} value must be a number";
            return false;
          }
        }

        return true;
      }
    }
  }
}
