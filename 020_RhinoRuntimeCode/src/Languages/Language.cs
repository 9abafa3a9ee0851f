/*
 * Base class for a language whose code objects are of type TCode. It builds TCode instances from
 * text, ids, URIs, storages, storage states or staged storage. It picks a language spec for a
 * piece of code by asking every specifier in Specifiers, and reports progress through a
 * LanguageStatus created in the constructor. Every public CreateCode overload starts from the
 * abstract parameterless CreateCode and then assigns an id, sets text, or loads content. The
 * explicit ILanguage members forward to these overloads, so interface callers get Code and typed
 * callers get TCode. Runtime and Support default to shared objects, and equality and hashing
 * depend only on Id.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;

using NuGet.Versioning;

using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Languages
{
    public abstract class Language<TCode> : ILanguage, IEquatable<ILanguage>
        where TCode : Code
    {
        /// <summary>
        /// Runtime returned by default when a derived language does not override Runtime. Queries
        /// report nothing: Contains is false, QueryPackage is null and the sequences are empty.
        /// Reload and Reset do nothing. Any call that adds, removes or inspects packages throws
        /// NotImplementedException.
        /// </summary>
        protected sealed class NoRuntime : Runtime
        {
            /// <summary>
            /// A single shared instance is returned by the default Runtime property, so every
            /// language without its own runtime gets this same object.
            /// </summary>
            public static IRuntime None { get; } = new NoRuntime();


            public NoRuntime()
            { }

            public override CultureInfo CurrentCulture { get; set; } = CultureInfo.CurrentCulture;

            public override string AddPackage(RuntimePackage package) 
                => throw new NotImplementedException();

            public override void Reload()
            { }

            public override void Reset()
            { }

            /// <summary>
            /// Reports CorruptOnInit as the package site state rather than a ready state.
            /// </summary>
            public override PackageSiteState SiteState { get; } = PackageSiteState.CorruptOnInit;

            public override IEnumerable<Assembly> GetGeneratedAssemblies()
                => Enumerable.Empty<Assembly>();

            public override bool Contains(PackageSpec pkgSpec) => false;

            public override IPackage QueryPackage(PackageSpec pkgSpec) => null;

            public override IEnumerable<IPackage> QueryPackages()
                => Enumerable.Empty<IPackage>();

            public override IEnumerable<IPackage> AddPackages(IEnumerable<PackageSpec> pkgSpecs)
                => throw new NotImplementedException();

            public override IEnumerable<IPackage> AddPackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress)
                => throw new NotImplementedException();

            public override IEnumerable<IPackage> RemovePackages(IEnumerable<PackageSpec> pkgSpecs)
                => throw new NotImplementedException();

            public override IEnumerable<IPackage> RemovePackages(IEnumerable<PackageSpec> pkgSpecs, IProgress<ProgressReport> progress)
                => throw new NotImplementedException();

            public override IEnumerable<PackageSpec> GetPackageDependencies(PackageSpec pkgSpec)
                => throw new NotImplementedException();

            public override IEnumerable<string> GetPackageLibraries(
                PackageSpec pkgSpec, TargetFramework framework, TargetArchitecture architecture)
                => throw new NotImplementedException();

            public override IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec)
                => throw new NotImplementedException();

            public override IEnumerable<string> GetPackageFiles(PackageSpec pkgSpec, string path)
                => throw new NotImplementedException();
        }

        /// <summary>
        /// Support returned by default when Support is not overridden. Its Capabilities are
        /// SupportCapabilities.None, which the gated ISupport members in LanguageSupport check
        /// before dispatching.
        /// </summary>
        protected sealed class NoSupport : LanguageSupport<TCode>
        {
            public static ISupport None { get; } = new NoSupport();


            public NoSupport()
            { }

            public override SupportCapabilities Capabilities { get; } = SupportCapabilities.None;
        }

        /// <summary>
        /// Progress status that also raises StatusChanged on each state change, after the base
        /// class handling. It passes m_owner as the sender rather than the status object itself.
        /// </summary>
        protected sealed class LanguageStatus : ProgressStatus<ILanguage>, ILanguageStatus
        {
            public event LanguageStatusEventHandler StatusChanged;


            public LanguageStatus(ILanguage lang) : base(lang)
            { }

            protected override void OnStateChanged(ProgressChangedEventArgs args)
            {
                base.OnStateChanged(args);
                StatusChanged?.Invoke(this.m_owner, args);
            }
        }


        /// <summary>
        /// Created once in the constructor and exposed read-only through Status as ILanguageStatus.
        /// </summary>
        protected LanguageStatus m_status;

        public abstract LanguageIdentity Id { get; }

        public virtual LanguageCapabilities Capabilities { get; } = LanguageCapabilities.ExecutableTracableText;

        public virtual IRuntime Runtime { get; } = NoRuntime.None;

        public virtual ISupport Support { get; } = NoSupport.None;

        /// <summary>
        /// The status exists before any derived constructor body runs, because the base constructor
        /// runs first.
        /// </summary>
        public Language() => m_status = new LanguageStatus(this);


        public ILanguageStatus Status => m_status;


        /// <summary>
        /// Collects matching specs through QuerySpecs and, if any specifier matched, returns the
        /// greatest by LanguageSpec's ordering. For example, if two specifiers yield specs A and B
        /// with B greater than A, spec is B and the result is true. With no match, spec stays null
        /// and the result is false.
        /// </summary>
        public bool TryQuerySpecs(ICode code, out LanguageSpec spec)
        {
            spec = null;

            var specs = QuerySpecs(code);

            if (specs.Any())
            {
                spec = specs.Max();
                return true;
            }

            return false;
        }

        /// <summary>
        /// Makes the same selection as TryQuerySpecs, but falls back to LanguageSpec.Any instead of
        /// null when no specifier matches, so callers always get a spec.
        /// </summary>
        public LanguageSpec QuerySpec(ICode code)
        {
            var specs = QuerySpecs(code);

            if (specs.Any())
                return specs.Max();

            return LanguageSpec.Any;
        }

        /// <summary>
        /// Asks each specifier in turn and keeps each spec it reports. The HashSet drops specs that
        /// compare equal, so two specifiers reporting the same spec count once. The result is empty
        /// when none match.
        /// </summary>
        protected IEnumerable<LanguageSpec> QuerySpecs(ICode code)
        {
            var specs = new HashSet<LanguageSpec>();

            foreach (var specifier in Specifiers)
            {
                if (specifier.Specify(code, out var spec))
                    specs.Add(spec);
            }

            return specs;
        }

        Code ILanguage.CreateCode() => CreateCode();
        Code ILanguage.CreateCode(Guid id) => CreateCode(id);
        /// <summary>
        /// Id is assigned after the abstract CreateCode returns, overwriting the id the new
        /// instance was given. The id-taking overloads below build on this one, so the id is
        /// already set before text is set or content is loaded.
        /// </summary>
        public TCode CreateCode(Guid id)
        {
            var code = CreateCode();
            code.Id = id;
            return code;
        }

        Code ILanguage.CreateCode(string text) => CreateCode(text);
        public virtual TCode CreateCode(string text)
        {
            var code = CreateCode();
            code.Text.Set(text);
            return code;
        }

        Code ILanguage.CreateCode(Guid id, string text) => CreateCode(id, text);
        public virtual TCode CreateCode(Guid id, string text)
        {
            var code = CreateCode(id);
            code.Text.Set(text);
            return code;
        }

        Code ILanguage.CreateCode(Uri uri) => CreateCode(uri);
        /// <summary>
        /// Loads through the storage obtained from uri.GetStorage(). The serializer overloads pass
        /// an explicit ICodeStorageSerializer to Load, and the others call the one-argument Load.
        /// </summary>
        public virtual TCode CreateCode(Uri uri)
        {
            var code = CreateCode();
            code.Load(uri.GetStorage());
            return code;
        }

        Code ILanguage.CreateCode(Uri uri, ICodeStorageSerializer serializer) => CreateCode(uri, serializer);
        public virtual TCode CreateCode(Uri uri, ICodeStorageSerializer serializer)
        {
            var code = CreateCode();
            code.Load(uri.GetStorage(), serializer);
            return code;
        }

        Code ILanguage.CreateCode(Guid id, Uri uri) => CreateCode(id, uri);
        public virtual TCode CreateCode(Guid id, Uri uri)
        {
            var code = CreateCode(id);
            code.Load(uri.GetStorage());
            return code;
        }

        Code ILanguage.CreateCode(Guid id, Uri uri, ICodeStorageSerializer serializer) => CreateCode(id, uri, serializer);
        public virtual TCode CreateCode(Guid id, Uri uri, ICodeStorageSerializer serializer)
        {
            var code = CreateCode(id);
            code.Load(uri.GetStorage(), serializer);
            return code;
        }

        Code ILanguage.CreateCode(IStorage storage) => CreateCode(storage);
        public virtual TCode CreateCode(IStorage storage)
        {
            var code = CreateCode();
            code.Load(storage);
            return code;
        }

        Code ILanguage.CreateCode(IStorage storage, ICodeStorageSerializer serializer) => CreateCode(storage, serializer);
        public virtual TCode CreateCode(IStorage storage, ICodeStorageSerializer serializer)
        {
            var code = CreateCode();
            code.Load(storage, serializer);
            return code;
        }

        Code ILanguage.CreateCode(Guid id, IStorage storage) => CreateCode(id, storage);
        public virtual TCode CreateCode(Guid id, IStorage storage)
        {
            var code = CreateCode(id);
            code.Load(storage);
            return code;

        }

        Code ILanguage.CreateCode(Guid id, IStorage storage, ICodeStorageSerializer serializer) => CreateCode(id, storage, serializer);
        public virtual TCode CreateCode(Guid id, IStorage storage, ICodeStorageSerializer serializer)
        {
            var code = CreateCode(id);
            code.Load(storage, serializer);
            return code;
        }

        Code ILanguage.CreateCode(Guid id, StorageState storageState) => CreateCode(id, storageState);
        /// <summary>
        /// Restores content from a StorageState instead of reading a storage, after the id is
        /// assigned.
        /// </summary>
        public virtual TCode CreateCode(Guid id, StorageState storageState)
        {
            var code = CreateCode(id);
            code.Load(storageState);
            return code;

        }

        Code ILanguage.CreateCode(Guid id, StorageState storageState, ICodeStorageSerializer serializer) => CreateCode(id, storageState, serializer);
        public virtual TCode CreateCode(Guid id, StorageState storageState, ICodeStorageSerializer serializer)
        {
            var code = CreateCode(id);
            code.Load(storageState, serializer);
            return code;
        }

        Code ILanguage.CreateCode(StageStorage stageStorage) => CreateCode(stageStorage);
        /// <summary>
        /// Fills the new code from staged storage through UnStage rather than Load.
        /// </summary>
        public virtual TCode CreateCode(StageStorage stageStorage)
        {
            var code = CreateCode();
            code.UnStage(stageStorage);
            return code;
        }

        Code ILanguage.CreateCode(Guid id, StageStorage stageStorage) => CreateCode(id, stageStorage);
        public virtual TCode CreateCode(Guid id, StageStorage stageStorage)
        {
            var code = CreateCode(id);
            code.UnStage(stageStorage);
            return code;
        }

               

        /// <summary>
        /// Every CreateCode overload starts from this one, so a derived language prepares each
        /// fresh TCode here.
        /// </summary>
        public abstract TCode CreateCode();

        public virtual IEnvirons Environs => NuGetEnvirons.User;

        /// <summary>
        /// Enumerated anew by QuerySpecs on every spec query.
        /// </summary>
        public abstract IEnumerable<ILanguageSpecifier> Specifiers { get; }

        public abstract LanguageStoredLibrary CreateLibrary(Uri uri);

        public abstract LanguageSourceLibrary CreateLibrary(string name);


        /// <summary>
        /// Two languages are equal when their Ids are equal, whatever their concrete types or
        /// instances.
        /// </summary>
        public virtual bool Equals(ILanguage other)
        {
            if (other == null) return false;
            return Id.Equals(other.Id);
        }

        /// <summary>
        /// Reference-equal objects return true at once. Anything that is not an ILanguage becomes
        /// null through the as cast and so compares unequal.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null) return false;
            if (object.ReferenceEquals(this, obj))
                return true;
            return Equals(obj as ILanguage);
        }

        /// <summary>
        /// Hashes the Id alone, so it agrees with Equals.
        /// </summary>
        public override int GetHashCode() => Id.GetHashCode();
    }
}
