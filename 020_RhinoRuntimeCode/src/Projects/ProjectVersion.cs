/*
 * Extends PackageVersion with BuildVersion, a copy of the version in which a missing patch or
 * build (a negative value) is replaced with a number taken from the local clock. Every public
 * constructor except the copy constructor recomputes BuildVersion, as do every With method and
 * Read, so it follows the components. The With methods build a new instance through the protected
 * parameterless constructor and an object initializer, and leave this instance untouched.
 * NextBuild changes an existing instance, and only its BuildVersion.
 */
using System;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Projects
{
  public class ProjectVersion : PackageVersion
  {
    #region Members

    public PackageVersion BuildVersion { get; protected set; } = PackageVersion.Zero;

    /// <summary>
    /// patch = days since January 1st 2000, build = seconds since midnight / 2.
    /// </summary>
    public static ProjectVersion NextBuildOf(
      int major, 
      int minor)
    {
      // Example: at 18:00 the build number is 64800 seconds / 2 = 32400.
      var buildNumbers = NextBuildNumbers();
      var patch = buildNumbers.Item1;
      var build = buildNumbers.Item2;

      return new ProjectVersion(major, minor, patch, build);
    }

    #endregion

    #region Constructors

    [DataConstructor]
    protected ProjectVersion() { }

    public ProjectVersion(
      int major, 
      int minor) : base(major, minor)
    {
      BuildVersion = ResetBuildVersion();
    }
    
    public ProjectVersion(int major, int minor, string prerelease) : base(major, minor, prerelease)
    {
      BuildVersion = ResetBuildVersion();
    }
    
    public ProjectVersion(int major, int minor, int patch) : base(major, minor, patch)
    {
      BuildVersion = ResetBuildVersion();
    }
    
    public ProjectVersion(int major, int minor, int patch, string prerelease) : base(major, minor, patch, prerelease)
    {
      BuildVersion = ResetBuildVersion();
    }
    
    public ProjectVersion(int major, int minor, int patch, int build) : base(major, minor, patch, build)
    {
      BuildVersion = ResetBuildVersion();
    }

    public ProjectVersion(int major, int minor, int patch, string prerelease, int build) :
      base(major, minor, patch, prerelease, build)
    {
      BuildVersion = ResetBuildVersion();
    }

    /// <summary>
    /// Casts each unsigned part to int before passing it on.
    /// </summary>
    public ProjectVersion(uint major, uint minor, uint patch, string prerelease, uint build)
      : this((int)major, (int)minor, (int)patch, prerelease, (int)build)
    {
    }

    /// <summary>
    /// After the base parses the string, a negative Minor is rejected. The other constructors add
    /// no such check here.
    /// </summary>
    public ProjectVersion(string version) : base(version)
    {
      if (Minor < 0)
        throw new ArgumentException("Minor can not be less than zero");
      
      BuildVersion = ResetBuildVersion();
    }
    
    public ProjectVersion(Version version) : base(version)
    {
      BuildVersion = ResetBuildVersion();
    }

    /// <summary>
    /// Shares the source's BuildVersion instead of recomputing it, so a copy keeps the same
    /// clock-based numbers.
    /// </summary>
    public ProjectVersion(ProjectVersion version) : base(version)
    {
      BuildVersion = version.BuildVersion;
    }

    #endregion

    #region Immutable Modifiers

    public ProjectVersion WithMajor(int major)
    {
      if (major < 0) 
        throw new ArgumentException("Major can not be less than zero");
        
      // m_spec is rebuilt from the new components so the string form matches them; the other With
      // methods follow the same pattern.
      var version = new ProjectVersion
      {
        m_spec = PackageVersionSpec.ToVersionString(major, Minor, Patch, PreRelease, Build),
        Major = major,
        Minor = Minor,
        Patch = Patch,
        PreRelease = PreRelease,
        Build = Build
      };

      // Computed on the new instance, so the filled-in numbers follow the new components, not this
      // one's.
      version.BuildVersion = version.ResetBuildVersion();
      return version;
    }
      
    public ProjectVersion WithMinor(int minor)
    {
      if (minor < 0)
        throw new ArgumentException("Minor can not be less than zero");
        
      var version = new ProjectVersion
      {
        m_spec = PackageVersionSpec.ToVersionString(Major, minor, Patch, PreRelease, Build),
        Major = Major,
        Minor = minor,
        Patch = Patch,
        PreRelease = PreRelease,
        Build = Build
      };
      
      version.BuildVersion = version.ResetBuildVersion();
      return version;
    }
      
    public ProjectVersion WithPatch(int patch)
    {
      if (patch < 0)
        throw new ArgumentException("Patch can not be less than zero");

      var version = new ProjectVersion
      {
        m_spec = PackageVersionSpec.ToVersionString(Major, Minor, patch, PreRelease, Build),
        Major = Major,
        Minor = Minor,
        Patch = patch,
        PreRelease = PreRelease,
        Build = Build
      };

      version.BuildVersion = version.ResetBuildVersion();
      return version;
    }

    public ProjectVersion WithFullRelease()
    {
      var version = new ProjectVersion
      {
        m_spec = PackageVersionSpec.ToVersionString(Major, Minor, Patch, string.Empty, Build),
        Major = Major,
        Minor = Minor,
        Patch = Patch,
        PreRelease = string.Empty,
        Build = Build
      };
      
      version.BuildVersion = version.ResetBuildVersion();
      return version;
    }
      
    /// <summary>
    /// Rejects empty or whitespace text; WithFullRelease is the way to clear the pre-release.
    /// </summary>
    public ProjectVersion WithPreRelease(string prerelease)
    {
      if (string.IsNullOrWhiteSpace(prerelease))
        throw new ArgumentException("PreRelease can not be empty or whitespace");
        
      var version = new ProjectVersion
      {
        m_spec = PackageVersionSpec.ToVersionString(Major, Minor, Patch, prerelease, Build),
        Major = Major,
        Minor = Minor,
        Patch = Patch,
        PreRelease = prerelease,
        Build = Build
      };

      version.BuildVersion = version.ResetBuildVersion();
      return version;
    }

    public ProjectVersion WithBuild(int build)
    {
      if (build < 0)
        throw new ArgumentException("Build can not be less than zero");
        
      var version = new ProjectVersion
      {
        m_spec = PackageVersionSpec.ToVersionString(Major, Minor, Patch, PreRelease, build),
        Major = Major,
        Minor = Minor,
        Patch = Patch,
        PreRelease = PreRelease,
        Build = build
      };

      version.BuildVersion = version.ResetBuildVersion();
      return version;
    }

    /// <summary>
    /// -1 marks the patch as absent, so the new BuildVersion takes the day count as its patch.
    /// Example: 1.2.3 becomes 1.2, and its BuildVersion patch is the number of days since 2000.
    /// </summary>
    public ProjectVersion WithNoPatch()
    {
      var version = new ProjectVersion
      {
        m_spec = PackageVersionSpec.ToVersionString(Major, Minor, -1, PreRelease, Build),
        Major = Major,
        Minor = Minor,
        Patch = -1,
        PreRelease = PreRelease,
        Build = Build
      };
      
      version.BuildVersion = version.ResetBuildVersion();
      return version;
    }
    
    /// <summary>
    /// -1 marks the build as absent. Example: at 18:00 the new BuildVersion gets build 32400.
    /// </summary>
    public ProjectVersion WithNoBuild()
    {
      var version = new ProjectVersion
      {
        m_spec = PackageVersionSpec.ToVersionString(Major, Minor, Patch, PreRelease, -1),
        Major = Major,
        Minor = Minor,
        Patch = Patch,
        PreRelease = PreRelease,
        Build = -1
      };
      
      version.BuildVersion = version.ResetBuildVersion();
      return version;
    }

    #endregion

    #region Methods

    /// <summary>
    /// Recomputes BuildVersion in place. New clock numbers appear only when Patch or Build is
    /// absent; otherwise the result repeats the stored components.
    /// </summary>
    public void NextBuild()
    {
      BuildVersion = ResetBuildVersion();
    }

    /// <summary>
    /// Sets BuildVersion from the given numbers, ignoring the stored Patch and Build; the version's
    /// own components do not change.
    /// </summary>
    public void NextBuild(int patch, int build)
    {
      if (patch < 0)
        throw new ArgumentException("Patch can not be less than zero");
      
      if (build < 0)
        throw new ArgumentException("Build can not be less than zero");
      
      BuildVersion = ResetBuildVersion(patch, build);
    }

    protected PackageVersion ResetBuildVersion()
    {
      // Only the absent part is replaced. Example: 1.2.3 with Build -1 at 18:00 gives a
      // BuildVersion with patch 3 and build 32400.
      if (Patch < 0 || Build < 0)
      {
        var buildNumbers = NextBuildNumbers();
        var buildPatch = Patch >= 0 ? Patch : buildNumbers.Item1;
        var buildBuild = Build >= 0 ? Build : buildNumbers.Item2;

        return ResetBuildVersion(buildPatch, buildBuild);
      }
      
      return ResetBuildVersion(Patch, Build);
    }
    
    /// <summary>
    /// Builds the result through the parameterless constructor and an object initializer. That
    /// constructor computes nothing, so the result's own BuildVersion stays Zero and the
    /// computation does not recurse.
    /// </summary>
    protected PackageVersion ResetBuildVersion(int patch, int build)
    {
      return new ProjectVersion
      {
        m_spec = PackageVersionSpec.ToVersionString(Major, Minor, patch, PreRelease, build),
        Major = Major,
        Minor = Minor,
        Patch = patch,
        PreRelease = PreRelease,
        Build = build
      };
    }

    /// <summary>
    /// patch = days since January 1st 2000, build = seconds since midnight / 2.
    /// </summary>
    protected static (int, int) NextBuildNumbers()
    {
      // Ticks are subtracted directly, so the day count follows the local clock returned by
      // DateTime.Now.
      var start = new DateTime(2000, 1, 1);
      var timestamp = DateTime.Now;
      var ticks = timestamp.Ticks - start.Ticks;
      var span = new TimeSpan(ticks);
      // Counts whole days only, so the patch changes at midnight, when the build starts again.
      // Example: 18:00 on 3 Jan 2000 is 2.75 days, which gives patch 2.
      var patch = span.Days;
      // Convert.ToInt32 rounds to the nearest integer, with ties going to the even one. Example: 3
      // seconds gives 1.5, which rounds to 2. Just before midnight the value reaches its largest,
      // 43200.
      var build = Convert.ToInt32(timestamp.TimeOfDay.TotalSeconds / 2.0);

      return (patch, build);
    }

    #endregion

    #region ISerializable

    /// <summary>
    /// This override does not read BuildVersion; it derives it again once the base has filled the
    /// components.
    /// </summary>
    public override void Read(IReader reader)
    {
      base.Read(reader);
      BuildVersion = ResetBuildVersion();
    }

    #endregion

    #region Statics

    /// <summary>
    /// ProjectIdentity stores Zero when given a null version, and a new ProjectIdentity starts at
    /// Default.
    /// </summary>
    public static ProjectVersion Zero { get; } = new(0, 0, 0);
    
    public static ProjectVersion Default { get; } = new(0, 1, 0);
    
    #endregion
  }
}
