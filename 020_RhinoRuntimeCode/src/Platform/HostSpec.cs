/*
 * Describes a pattern that hosts are matched against: a name, a host version spec, and an OS and
 * architecture that default to Any. Matches compares only name and version, so OS and architecture
 * never affect a match. Equality between specs is strict and case-sensitive, unlike matching.
 * Serialization writes only the parts that differ from their defaults and reads back any part
 * present, so a missing part keeps its default.
 */
using Rhino.Runtime.Code.Serialization;
using System;

namespace Rhino.Runtime.Code.Platform {
  public class HostSpec : IEquatable<HostSpec>, IEquatable<Host>, ISerializable {

    /// <summary>
    /// Default-constructed: empty name, any version, any OS and any architecture, so Write emits no
    /// entries for it.
    /// </summary>
    public static HostSpec Any { get; } = new HostSpec();

    public string Name { get; protected set; } = string.Empty;
    public HostVersionSpec Version { get; protected set; } = HostVersionSpec.Any;
    public TargetOS OS { get; protected set; } = TargetOS.Any;
    public TargetArchitecture Architecture { get; protected set; } = TargetArchitecture.Any;

    [DataConstructor]
    protected HostSpec() { }

    public HostSpec(string name, TargetOS os = TargetOS.Any, TargetArchitecture architecture = TargetArchitecture.Any) {
      Name = name;
      OS = os;
      Architecture = architecture;
    }

    public HostSpec(string name, HostVersionSpec version, TargetOS os = TargetOS.Any, TargetArchitecture architecture = TargetArchitecture.Any) : this(name, os, architecture) {
      Version = version;
    }

    public string ToHostSpecString() {
      // The name and the version text are joined by a single space, even when the name is empty.
      return Name + " " + Version.ToVersionSpecString();
    }
    public string ToHostString() {
      return Name + " " + Version.ToVersionString();
    }
    /// <summary>
    /// Matches a HostSpec with a loaded Host
    /// </summary>
    public virtual bool Matches(Host host) {
      // A null host never matches, even against Any.
      if (host is null || host == default(Host)) return false;
      // An empty name matches every host; otherwise names must agree ignoring case, so "MyHost"
      // matches "myhost".
      var nameMatch = string.IsNullOrEmpty(Name) || Name.Equals(host.Name, StringComparison.InvariantCultureIgnoreCase);
      // Version matching uses the exact compare rule of HostVersionSpec.Matches.
      var versionMatch = Version.Matches(host.Version);
      return nameMatch && versionMatch;
    }

    public static bool operator !=(HostSpec left, HostSpec right) { return !(left == right); }
    public static bool operator ==(HostSpec left, HostSpec right) { return object.ReferenceEquals(left, null) ? object.ReferenceEquals(right, null) : left.Equals(right); }

    /// <summary>
    /// Indicates whether the current HostSpec is equal to another HostSpec.
    /// </summary>
    public virtual bool Equals(HostSpec other) {
      if (other is null)
        return false;

      // Unlike Matches, names here are compared ordinally and case-sensitively, and OS and
      // architecture must also be equal.
      if (Name.Equals(other.Name)
        && OS.Equals(other.OS)
        && Architecture.Equals(other.Architecture)
        && Version.Equals(other.Version))
        return true;

      return false;
    }

    /// <summary>
    /// Indicates whether this HostSpec is equal to another Host.
    /// </summary>
    public virtual bool Equals(Host other) {
      if (other is null)
        return false;

      // Compares this spec's name, OS, architecture and version with the host's own values.
      if (Name.Equals(other.Name)
        && OS.Equals(other.OS)
        && Architecture.Equals(other.Architecture)
        && Version.Equals(other.Version))
        return true;

      return false;
    }

    /// <summary>
    /// Determines whether the specified object is equal to the current object.
    /// </summary>
    public override bool Equals(object obj) {
      if (obj is null) return false;
      if (ReferenceEquals(this, obj)) return true;
      return Equals(obj as HostSpec);
    }

    /// <summary>
    /// Returns the hash code for this instance.
    /// </summary>
    public override int GetHashCode() {
      // Hash combines all four parts that Equals(HostSpec) compares; unchecked lets the multiply
      // wrap instead of throwing on overflow.
      unchecked {
        int hash = 17;
        hash = hash * 23 + Name.GetHashCode();
        hash = hash * 23 + Version.GetHashCode();
        hash = hash * 23 + OS.GetHashCode();
        hash = hash * 23 + Architecture.GetHashCode();
        return hash;
      }
    }

    public override string ToString() {
      return ToHostSpecString();
    }

    #region ISerializable

    public void Read(IReader reader) {
      // Each entry is optional; a missing entry leaves the default set by the constructor.
      if (reader.TryReadString("name", out var name)) {
        Name = name;
      }
      if (reader.TryRead<HostVersionSpec>("version", out var version)) {
        Version = version;
      }
      if (reader.TryReadEnum<TargetOS>("os", out var OS)) {
        this.OS = OS;
      }
      if (reader.TryReadEnum<TargetArchitecture>("arch", out var architecture)) {
        Architecture = architecture;
      }
    }

    public void Write(IWriter writer) {
      // Default parts are skipped, so a spec carrying only a name writes just the "name" entry.
      if (!string.IsNullOrWhiteSpace(Name)) {
        writer.WriteString("name", Name);
      }
      if (Version != HostVersionSpec.Any) {
        writer.Write("version", Version);
      }
      if (OS != TargetOS.Any) {
        writer.WriteEnum("os", OS);
      }
      if (Architecture != TargetArchitecture.Any) {
        writer.WriteEnum("arch", Architecture);
      }
    }

    #endregion
  }
}
