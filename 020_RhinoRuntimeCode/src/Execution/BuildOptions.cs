using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// Describes a mutable set of compile guards and a corresponding target framework and semantic system option metadata that constitutes the resolvable build
    /// configuration for a <see cref="Code"/> unit.
    /// </summary>
    public class BuildOptions
    {
        /// <summary>
        /// Compile guard identifiying that
        /// <see cref="TargetOS.macOS"/> <see cref="Rhino.Runtime.Code.TargetOS"/> code is executing.
        /// </summary>
        public static CompileGuard DEFINE_OS_MACOS { get; } = new CompileGuard("MACOS");

        /// <summary>
        /// Compile guard identifiying that
        /// <see cref="TargetOS.Windows"/> <see cref="Rhino.Runtime.Code.TargetOS"/> code is executing.
        /// </summary>
        public static CompileGuard DEFINE_OS_WINDOWS { get; } = new CompileGuard("WINDOWS");

        /// <summary>
        /// Compile guard identifiying that
        /// <see cref="TargetOS.Linux"/> <see cref="Rhino.Runtime.Code.TargetOS"/> code is executing.
        /// </summary>
        public static CompileGuard DEFINE_OS_LINUX { get; } = new CompileGuard("LINUX");

        /// <summary>
        /// Compile guard identifiying that
        /// <see cref="TargetOS.Unix"/> <see cref="Rhino.Runtime.Code.TargetOS"/> code is executing.
        /// </summary>
        public static CompileGuard DEFINE_OS_UNIX { get; } = new CompileGuard("UNIX");

        /// <summary>
        /// Compile guard identifiying that
        /// .NET Standard code is executing.
        /// </summary>
        public static CompileGuard DEFINE_RUNTIME_NETSTANDARD { get; } = new CompileGuard("NETSTANDARD");

        /// <summary>
        /// Compile guard identifiying that
        /// .NET Framework code is executing.
        /// </summary>
        public static CompileGuard DEFINE_RUNTIME_NETFRAMEWORK { get; } = new CompileGuard("NETFRAMEWORK");

        /// <summary>
        /// Compile guard identifiying that
        /// .NET Core code is executing.
        /// </summary>
        public static CompileGuard DEFINE_RUNTIME_NETCORE => new CompileGuard("NET");

        /// <summary>
        /// Returns a 'Compile Guard' with a <see cref="CompileGuard.Identifier"/> equal to <c>NET{<paramref name="major"/>}_0</c>,
        /// where <c>{<paramref name="major"/>}</c> is the string representation of the <paramref name="major"/> version argument given.
        /// Code that is compiled with a named symbol defined will only have that code block execute when
        /// the <see cref="TargetFramework"/> matches the <paramref name="major"/> version specified.
        /// </summary>
        /// <param name="major">
        /// The major version number of the <see cref="TargetFramework"/> for this <see cref="CompileGuard"/> that is passed to the underlying <see cref="CompileGuard.Identifier"/>.
        /// </param>
        public static CompileGuard DEFINE_RUNTIME_NETCORE_MAJOR(int major) => new CompileGuard($"NET{major}_0");

        /// <summary>
        /// Returns a 'Compile Guard' with a <see cref="CompileGuard.Identifier"/> equal to <c>NET{<paramref name="major"/>}_0</c>,
        /// where <c>{<paramref name="major"/>}</c> is the string representation of the <paramref name="major"/> version argument given.
        /// Code that is compiled with a named symbol defined will only have that code block execute when
        /// the <see cref="TargetFramework"/> is greater than or equal to the <paramref name="major"/> version specified.
        /// </summary>
        /// <param name="major">
        /// The major version number of the <see cref="TargetFramework"/> for this <see cref="CompileGuard"/> that is passed to the underlying <see cref="CompileGuard.Identifier"/>.
        /// </param>
        public static CompileGuard DEFINE_RUNTIME_NETCORE_MAJOR_OR_GREATER(int major) => new CompileGuard($"NET{major}_0_OR_GREATER");

        /// <summary>
        /// Compile guard projected from <see cref="BuildKind.Debug"/> identifiying that debug code is executing.
        /// </summary>
        public static CompileGuard DEFINE_DEBUG { get; } = new CompileGuard("DEBUG");

        /// <summary>
        /// Gets the preferred target framework from either a <see cref="TargetAttribute"/> on the given <see cref="Code"/> unit
        /// or attempts to get a preferred target framework from package dependencies required.
        /// <para>If no target framework could be found from the attribute or packages required, then the <see cref="RhinoCode.GetPreferredTargetFramework"/> is used. </para>
        /// </summary>
        /// <param name="code">The code unit that may define a <see cref="TargetAttribute"/> or require certain packages.</param>
        /// <returns>The preferred framework from the given code and packages.</returns>
        public static TargetFramework GetTargetFramework(Code code)
        {
            // Starts from the host's preferred framework and the packages the code requires
            // without any build options, so nothing from an existing BuildOptions instance feeds
            // into the result.
            return GetTargetFramework(code, RhinoCode.GetPreferredTargetFramework(), code.QueryPackages());
        }

        /// <summary>
        /// Gets the preferred target framework from either a <see cref="TargetAttribute"/> on the given <see cref="Code"/> unit
        /// or attempts to get a preferred target framework from package dependencies required and the <see cref="BuildOptions.TargetFramework"/> 
        /// of the given <paramref name="options"/>. 
        /// <para>If no target framework could be found from the attribute or packages required, then the <see cref="BuildOptions.TargetFramework"/> is used. </para>
        /// </summary>
        /// <param name="code">The code unit that may define a <see cref="TargetAttribute"/> or require certain packages.</param>
        /// <param name="options">The options that may specify the target framework.</param>
        /// <returns>The preferred framework from the given code and packages.</returns>
        public static TargetFramework GetTargetFramework(Code code, BuildOptions options)
        {
            // Starts from the framework already held by the options and queries packages in the
            // context of those options, so an earlier resolution is the baseline.
            return GetTargetFramework(code, options.TargetFramework, code.QueryPackages(options));
        }

        /// <summary>
        /// Gets the preferred target framework from either a <see cref="TargetAttribute"/> on the given <see cref="Code"/> unit
        /// or attempts to get a preferred target framework from package dependencies required and the given <see cref="TargetFramework"/> argument.
        /// <para>If no target framework could be found from the attribute or packages required, then the <see cref="BuildOptions.TargetFramework"/> is used. </para>
        /// </summary>
        /// <param name="code">The code unit that may define a <see cref="TargetAttribute"/> or require certain packages.</param>
        /// <param name="framework">The framework that may specify the target framework.</param>
        /// <param name="packages">Packages that may specify the target framework.</param>
        /// <returns>The preferred framework from the given code and packages.</returns>
        public static TargetFramework GetTargetFramework(Code code, TargetFramework framework, IEnumerable<IPackage> packages)
        {
            // Precedence is argument, then execution spec, then packages. Each later source
            // replaces the earlier one, so packages have the last word.
            TargetFramework codeFramework = framework;

            // check for target framework required from code execution specifications.
            if (code.Text.GetExecSpecs().TryGetNETRuntimeSpec(out TargetFramework specFramework))
            {
                // A runtime spec in the code text overrides the framework passed in. It also
                // becomes the baseline for the package lookup below.
                codeFramework = specFramework;
            }

            // check for target from packages
            if (NuGetEnviron.TryGetTargetFramework(codeFramework, packages.OfType<NuGetPackage>(), out TargetFramework packageFramework))
            {
                // The package lookup is given the current result, not the original argument. Only
                // NuGetPackage instances take part; other IPackage kinds are ignored here.
                codeFramework = packageFramework;
            }

            return codeFramework;
        }

        public BuildKind BuildKind { get; protected set; }

        public CompileGuardCollection CompileGuards { get; protected set; }

        public IPathResolver PathResolver { get; set; }

        /// <summary>
        /// This initialiser runs before any constructor body. Constructors that take a framework
        /// overwrite it, and they must do so before GetCompileGuards runs, because the guards are
        /// derived from it.
        /// </summary>
        public TargetFramework TargetFramework { get; protected set; } = RhinoCode.GetPreferredTargetFramework();

        public ContextOptions Options { get; } = new ContextOptions();

        public bool PreferBasePathResolution { get; set; } = true;

        public BuildOptions()
        {
            // BuildKind keeps its default value here, so the DEBUG guard is present only if that
            // default happens to be Debug.
            CompileGuards = new CompileGuardCollection(GetCompileGuards());
        }

        public BuildOptions(BuildKind buildKind)
        {
            // BuildKind is assigned before the guards are generated because GetCompileGuards reads
            // it to decide on DEBUG.
            BuildKind = buildKind;
            CompileGuards = new CompileGuardCollection(GetCompileGuards());
        }

        /// <summary>
        /// Guards are copied as they are rather than regenerated, so guards added by hand survive
        /// the copy. The PathResolver instance is shared with the source, not duplicated.
        /// </summary>
        public BuildOptions(BuildOptions options)
        {
            TargetFramework = options.TargetFramework;
            BuildKind = options.BuildKind;
            CompileGuards = new CompileGuardCollection(options.CompileGuards);
            Options = new ContextOptions(options.Options);
            PreferBasePathResolution = options.PreferBasePathResolution;
            PathResolver = options.PathResolver;
        }

        public BuildOptions(TargetFramework framework)
        {
            TargetFramework = framework;
            CompileGuards = new CompileGuardCollection(GetCompileGuards());
        }

        public BuildOptions(TargetFramework framework, BuildKind buildKind)
        {
            TargetFramework = framework;
            BuildKind = buildKind;
            CompileGuards = new CompileGuardCollection(GetCompileGuards());
        }

        public BuildOptions(TargetFramework framework, BuildOptions options)
        {
            TargetFramework = framework;
            BuildKind = options.BuildKind;
            // Framework and BuildKind are assigned first because GetCompileGuards reads them. NET*
            // guards from the old options are dropped, except the shared NETSTANDARD or
            // NETFRAMEWORK instance matching the new framework, and the new framework's guards are added. DEBUG, OS and user
            // guards carry over, and the set collapses duplicates by identifier.
            CompileGuards = new CompileGuardCollection(SkipNETCompileGuards(options.CompileGuards).Concat(GetCompileGuards()));
            Options = new ContextOptions(options.Options);
            PreferBasePathResolution = options.PreferBasePathResolution;
            PathResolver = options.PathResolver;
        }

        /// <summary>
        /// Resolves the build options <see cref="TargetFramework"/> and <see cref="CompileGuards"/> to the target framework on the code unit and packages it requires, updating
        /// this instance and also returning the resolved framework. 
        /// </summary>
        /// <param name="code">The code object to resolve the target framework for.</param>
        /// <returns>The framework that was resolved from the given code and packages it requires.</returns>
        public TargetFramework ResolveTargetFramework(Code code)
        {
            TargetFramework resolvedFramework = GetTargetFramework(code, TargetFramework, code.QueryPackages(this));

            // Guards are rebuilt only when the framework actually changes, so an unchanged
            // framework leaves any manual guard edits untouched.
            if (TargetFramework != resolvedFramework)
            {
                // This must be assigned before the guards are rebuilt, since GetCompileGuards
                // reads TargetFramework.
                TargetFramework = resolvedFramework;
                CompileGuards = new CompileGuardCollection(SkipNETCompileGuards(CompileGuards).Concat(GetCompileGuards()));
            }

            return resolvedFramework;
        }

        /// <summary>
        /// Gets compile guards for the current configuration of this instance properties.
        /// </summary>
        protected virtual IEnumerable<CompileGuard> GetCompileGuards()
        {
            if (BuildKind.Debug == BuildKind)
            {
                yield return DEFINE_DEBUG;
            }

            // At most one OS guard is produced. A TargetOS value not listed here produces none.
            switch (RhinoCode.TargetOS)
            {
                case TargetOS.macOS:
                    yield return DEFINE_OS_MACOS;
                    break;

                case TargetOS.Windows:
                    yield return DEFINE_OS_WINDOWS;
                    break;

                case TargetOS.Linux:
                    yield return DEFINE_OS_LINUX;
                    break;

                case TargetOS.Unix:
                    yield return DEFINE_OS_UNIX;
                    break;
            }

            // Any kind other than .NET Standard or .NET Framework is treated as .NET Core.
            switch (TargetFramework.Kind)
            {
                case TargetFramework.Kinds.NETStandard:
                    yield return DEFINE_RUNTIME_NETSTANDARD;
                    break;

                case TargetFramework.Kinds.NETFramework:
                    yield return DEFINE_RUNTIME_NETFRAMEWORK;
                    break;

                case TargetFramework.Kinds.NETCore:
                default:
                    int major = TargetFramework.Major;

                    yield return DEFINE_RUNTIME_NETCORE;
                    yield return DEFINE_RUNTIME_NETCORE_MAJOR(major);

                    // Emits one OR_GREATER guard per major version, from the target down to the
                    // preferred .NET Core major. For example, target 8 with preferred 7 gives NET,
                    // NET8_0, NET8_0_OR_GREATER and NET7_0_OR_GREATER. A target below the
                    // preferred major gives no OR_GREATER guards.
                    for (int i = major; i >= RhinoCode.PreferredNETCoreFramework.Major; i--)
                    {
                        yield return DEFINE_RUNTIME_NETCORE_MAJOR_OR_GREATER(i);
                    }
                    break;
            }

            // by default return platforms guards
            foreach (var guard in RhinoCode.Platforms.GetCompileGuards(TargetFramework, BuildKind))
            {
                yield return guard;
            }
        }

        /// <summary>
        /// Skips any compile guards that start with NET (i.e. NETCOREAPP, NETCORE, NETSTANDARD, NETFRAMEWORK), unless the guard is <see cref="DEFINE_RUNTIME_NETSTANDARD"/> or <see cref="DEFINE_RUNTIME_NETFRAMEWORK"/> and matches the current <see cref="TargetFramework"/>.
        /// </summary>
        /// <param name="guards">The guards to process</param>
        protected IEnumerable<CompileGuard> SkipNETCompileGuards(IEnumerable<CompileGuard> guards)
        {
            // The two kept guards are matched by reference. Those properties return one shared
            // instance, whereas an equal identifier created elsewhere, or the NET guard, which is
            // built anew on each read, is dropped. Platform guards whose identifier starts with
            // NET are dropped as well.
            return guards.Where(g => (ReferenceEquals(g, DEFINE_RUNTIME_NETSTANDARD) && TargetFramework.Kind == TargetFramework.Kinds.NETStandard) || 
                                     (ReferenceEquals(g, DEFINE_RUNTIME_NETFRAMEWORK) && TargetFramework.Kind == TargetFramework.Kinds.NETFramework) || 
                                     !g.Identifier.StartsWith("NET"));
        }
    }
}
