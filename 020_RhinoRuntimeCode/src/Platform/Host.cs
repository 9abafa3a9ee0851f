/*
 * Describes a running host application by process name, display name, version, OS and
 * architecture, and reads and writes itself through IReader and IWriter. The public constructors
 * reject a blank name and an empty version. OS and architecture always start from the runtime's
 * current target. Two hosts are equal only when all five values match, and the hash uses
 * ProcessName alone, which stays consistent because equal hosts share it.
 */
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Serialization;
using System;

namespace Rhino.Runtime.Code.Platform {
  public class Host : IEquatable<Host>, ISerializable {

    /// <summary>
    /// Built through the protected constructor, so it has empty names and HostVersion.Zero, values
    /// the public constructors refuse.
    /// </summary>
    public static Host None { get; } = new Host();

    public string ProcessName { get; protected set; } = string.Empty;
    public string Name { get; protected set; } = string.Empty;
    public HostVersion Version { get; protected set; } = HostVersion.Zero;
    public TargetOS OS { get; protected set; } = RhinoCode.TargetOS;
    public TargetArchitecture Architecture { get; protected set; } = RhinoCode.TargetArchitecture;

    [DataConstructor]
    protected Host() { }

    public Host(string name) {
      if (string.IsNullOrWhiteSpace(name))
        throw new ArgumentException($"Name can not be null or empty", nameof(name));
      // With a single name, the process name and display name are the same.
      ProcessName = name;
      Name = name;
    }

    public Host(string name, Version version) : this(name) {
      // System.Version compares by value here, so only a version equal to 0.0 with no build or
      // revision is refused; 0.0.0 passes.
      if (new Version() == version)
        throw new ArgumentException($"Version can not be empty", nameof(version));
      Version = new HostVersion(version);
    }

    public Host(string name, HostVersion version) : this(name) {
      if (HostVersion.Zero == version)
        throw new ArgumentException($"Version can not be empty", nameof(version));
      Version = version;
    }

    /// <summary>
    /// The name check in this(name) runs before the parent check; for parent "App" and name "Tool",
    /// ProcessName is "App" and Name is "Tool".
    /// </summary>
    public Host(string parent, string name) : this(name) {
      if (string.IsNullOrWhiteSpace(parent))
        throw new ArgumentException($"Parent can not be null or empty", nameof(parent));
      ProcessName = parent;
    }

    public Host(string parent, string name, Version version) : this(parent, name) {
      if (new Version() == version)
        throw new ArgumentException($"Version can not be empty", nameof(version));
      Version = new HostVersion(version);
    }

    public Host(string parent, string name, HostVersion version) : this(parent, name) {
      if (HostVersion.Zero == version)
        throw new ArgumentException($"Version can not be empty", nameof(version));
      Version = version;
    }

    public static bool operator !=(Host left, Host right) { return !(left == right); }
    /// <summary>
    /// A null left side is equal only to a null right side; otherwise the comparison goes to
    /// Equals(Host).
    /// </summary>
    public static bool operator ==(Host left, Host right) { return object.ReferenceEquals(left, null) ? object.ReferenceEquals(right, null) : left.Equals(right); }

    /// <summary>
    /// Indicates whether the current Host is equal to another Host.
    /// </summary>
    public virtual bool Equals(Host other) {
      if (other is null)
        return false;

      // String parts are compared ordinally and case-sensitively.
      if (this.ProcessName.Equals(other.ProcessName)
        && this.Name.Equals(other.Name)
        && this.OS.Equals(other.OS)
        && this.Architecture.Equals(other.Architecture)
        && this.Version.Equals(other.Version))
        return true;

      return false;
    }

    /// <summary>
    /// Determines whether the specified object is equal to the current object.
    /// </summary>
    public override bool Equals(object obj) {
      if (obj is null) return false;
      if (ReferenceEquals(this, obj)) return true;
      // Any object that is not a Host becomes null through the cast and so compares unequal.
      return Equals(obj as Host);
    }

    /// <summary>
    /// Returns the hash code for this instance.
    /// </summary>
    public override int GetHashCode() {
      return ProcessName.GetHashCode();
    }

    public override string ToString() {
      return $"{Name} {Version}";
    }

    #region ISerializable

    public void Read(IReader reader) {
      Name = reader.ReadString("name");
      // Process name falls back to the display name unless a "process" entry is present, mirroring
      // Write, which stores it only when the two differ.
      ProcessName = Name;
      if (reader.TryReadString("process", out var process)) {
        ProcessName = process;
      }
      // Version, OS and architecture are read without a Try, so these entries must be present.
      Version = reader.Read<HostVersion>("version");
      OS = reader.ReadEnum<TargetOS>("os");
      Architecture = reader.ReadEnum<TargetArchitecture>("arch");
    }

    public void Write(IWriter writer) {
      writer.WriteString("name", Name);
      if (ProcessName != Name) {
        writer.WriteString("process", ProcessName);
      }
      writer.Write<HostVersion>("version", Version);
      writer.WriteEnum("os", OS);
      writer.WriteEnum("arch", Architecture);
    }

    #endregion
  }
}
