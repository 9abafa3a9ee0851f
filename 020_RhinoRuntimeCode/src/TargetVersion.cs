/*
 * Represents a version of up to four numeric parts, where -1 marks a part as unset and the
 * constructors only set a leading run of parts. ToString prints a wildcard at the first unset
 * part, and serialization writes only set parts and reads back whichever are present.
 */
using System;

using Rhino.Runtime.Code.Collections;

using Rhino.Runtime.Code.Serialization;


namespace Rhino.Runtime.Code
{
    public sealed class TargetVersion : IEquatable<TargetVersion>, ISerializable
    {
      /// <summary>
      /// Has every part unset and prints as the wildcard; Equals matches it only with versions that
      /// also have all parts unset.
      /// </summary>
      public static TargetVersion Any { get; } = new TargetVersion();

      public static string WildCard { get; } = "*";

      public bool HasMajor => Major > -1;
      public bool HasMinor => Minor > -1;
      public bool HasPatch => Patch > -1;
      public bool HasBuild => Build > -1;

      public int Major { get; private set; } = -1;
      public int Minor { get; private set; } = -1;
      public int Patch { get; private set; } = -1;
      public int Build { get; private set; } = -1;

      [DataConstructor] private TargetVersion() { }

      /// <summary>
      /// Parts arrive as uint and are cast to int; in the default unchecked context a value above
      /// int.MaxValue becomes negative, and the part then reads as unset.
      /// </summary>
      public TargetVersion(uint major) { Major = (int)major; }

      public TargetVersion(uint major, uint minor)
      {
        Major = (int)major;
        Minor = (int)minor;
      }

      public TargetVersion(uint major, uint minor, uint patch)
      {
        Major = (int)major;
        Minor = (int)minor;
        Patch = (int)patch;
      }

      public TargetVersion(uint major, uint minor, uint patch, uint build)
      {
        Major = (int)major;
        Minor = (int)minor;
        Patch = (int)patch;
        Build = (int)build;
      }

      public bool Equals(TargetVersion other)
      {
        if (other == null)
          return false;
        return 
          Major == other.Major &&
          Minor == other.Minor &&
          Patch == other.Patch &&
          Build == other.Build;
      }
      public override bool Equals(object obj)
      {
        return Equals(obj as TargetVersion);
      }
      /// <summary>
      /// Folds the four parts with multiplier 23 from seed 17; unchecked lets the arithmetic wrap
      /// instead of throwing.
      /// </summary>
      public override int GetHashCode()
      {
        return unchecked(((
          17 * 23 + Major) * 23 +
          Minor) * 23 +
          Patch) * 23 +
          Build;
      }
      /// <summary>
      /// Stops at the first unset part and prints a wildcard there, so new TargetVersion(8, 1)
      /// gives 8.1.* and Any gives *.
      /// </summary>
      public override string ToString()
      {
        if (!HasMajor)
          return WildCard;
        if (!HasMinor)
          return String.Format("{0}.{1}", Major, WildCard);
        if (!HasPatch)
          return String.Format("{0}.{1}.{2}", Major, Minor, WildCard);
        if (!HasBuild)
          return String.Format("{0}.{1}.{2}.{3}", Major, Minor, Patch, WildCard);
        return String.Format("{0}.{1}.{2}.{3}", Major, Minor, Patch, Build);
      }

      /// <summary>
      /// Only keys present in the reader overwrite a part; absent keys leave the current value,
      /// which is -1 on a freshly data-constructed instance.
      /// </summary>
      public void Read(IReader reader)
      {
        int major;
        if (reader.TryReadInt32("major", out major))
          Major = major;
        int minor;
        if (reader.TryReadInt32("minor", out minor))
          Minor = minor;
        int patch;
        if (reader.TryReadInt32("patch", out patch))
          Patch = patch;
        int build;
        if (reader.TryReadInt32("build", out build))
          Build = build;
      }

      /// <summary>
      /// Unset parts are left out rather than written as -1, and Read then leaves them at their
      /// default.
      /// </summary>
      public void Write(IWriter writer)
      {
        if (HasMajor)
          writer.WriteInt32("major", Major);
        if (HasMinor)
          writer.WriteInt32("minor", Minor);
        if (HasPatch)
          writer.WriteInt32("patch", Patch);
        if (HasBuild)
          writer.WriteInt32("build", Build);
      }
    }

}
