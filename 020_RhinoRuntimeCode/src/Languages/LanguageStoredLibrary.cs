/*
 * Presents a storage-site library as a library for one language: the constructor finds the first
 * storage site for the base Uri and queries it, and every code the site returns is wrapped in a
 * LibraryEntry stamped with this library's LanguageSpec. Package restore collects package spec
 * entries from all codes through the package specifier and caches the result in
 * m_restoredEntrySet. m_entrySetRestored records whether that cache holds a restored set or only a
 * queried one. A change in the site clears the cache. Serialization writes only the base Uri and
 * language, and TryReadLibrary rebuilds the library through the resolved language.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Languages
{
    public abstract class LanguageStoredLibrary : AnySiteProxyLibrary<ILibraryPath, LibraryEntry>, ILanguageLibrary
    {
        /// <summary>
        /// Shared fallback returned wherever a real stored library cannot be created; it is built
        /// through the private constructor, so it keeps LanguageSpec.Any and an empty Name and
        /// Signature.
        /// </summary>
        public static LanguageStoredLibrary Empty { get; } = new EmptyStoredLibrary();

        public string Name { get; protected set; } = string.Empty;
        public LanguageSpec LanguageSpec { get; protected set; } = LanguageSpec.Any;
        public override string Signature { get; } = string.Empty;

        /// <summary>
        /// Holds either a restored or a merely queried package set, told apart by
        /// m_entrySetRestored; null means nothing is cached.
        /// </summary>
        protected CompilePackageSet m_restoredEntrySet;
        private bool m_entrySetRestored;
        /// <summary>
        /// Replaced only by the four-argument constructor, which rejects null.
        /// </summary>
        protected Environments.ICodePackageSpecifier m_packageSpecifier = new Environments.PackageSpecifierByText();

        /// <summary>
        /// Reached only by EmptyStoredLibrary, and it skips the language check and the storage
        /// query.
        /// </summary>
        private LanguageStoredLibrary() { }

        protected LanguageStoredLibrary(LanguageSpec spec, LanguageSpec querySpec, Uri baseUri)
        {
            // Only the family-level check is made here; querySpec, which may differ, is what the
            // storage site is queried with.
            if (spec == LanguageSpec.Any)
                throw new LibraryException("Language spec of a LanguageStoredLibrary must at least specify language family");

            // LINQ First throws if no storage site handles this Uri, so construction fails instead
            // of yielding a library without a site.
            var storageSite = RhinoCode.StorageSites.OfUri(baseUri).First<IStorageSite>();
            m_library = storageSite.Query(baseUri, querySpec);
            m_base = baseUri.ToCollectionUri();
            LanguageSpec = spec;
            Name = baseUri.GetName().ToNormFilePath();
            // Must run after the base and Name are assigned, because ComputeSignature reads both.
            Signature = ComputeSignature();

            // Keeps the package cache in step with the storage content through OnLibraryChanged.
            m_library.Changed += (l) => OnLibraryChanged();
        }

        protected LanguageStoredLibrary(LanguageSpec spec, LanguageSpec querySpec, Uri baseUri, Environments.ICodePackageSpecifier packageSpecifier)
            : this(spec, querySpec, baseUri)
        {
            // This check runs after the chained constructor, so the storage query has already been
            // made when it throws.
            if (packageSpecifier == null)
                throw new ArgumentNullException(nameof(packageSpecifier));

            m_packageSpecifier = packageSpecifier;
        }

        public override IEnumerable<ILibraryPath> GetPaths()
        {
            return m_library.GetPaths();
        }

        public override IEnumerable<ILibraryPath> GetPaths(ILibraryPath path)
        {
            return m_library.GetPaths(path);
        }

        /// <summary>
        /// Lazily wraps each code again on every enumeration, so entries are not shared between
        /// calls.
        /// </summary>
        public override IEnumerable<LibraryEntry> GetCodes()
        {
            foreach (var code in m_library.GetCodes())
            {
                yield return new LibraryEntry(code, this.LanguageSpec);
            }
        }

        public override IEnumerable<LibraryEntry> GetCodes(ILibraryPath path)
        {
            foreach (var code in m_library.GetCodes(path))
            {
                yield return new LibraryEntry(code, this.LanguageSpec);
            }
        }

        public override LibraryShelf<ILibraryPath, LibraryEntry> Traverse()
        {
            var shelf = m_library.Traverse();
            return new LibraryShelf<ILibraryPath, LibraryEntry>(shelf.Path, shelf.GetPaths(), shelf.GetCodes().Select(c => new LibraryEntry(c, this.LanguageSpec)));
        }

        public override LibraryShelf<ILibraryPath, LibraryEntry> Traverse(ILibraryPath path)
        {
            var shelf = m_library.Traverse(path);
            return new LibraryShelf<ILibraryPath, LibraryEntry>(shelf.Path, shelf.GetPaths(), shelf.GetCodes().Select(c => new LibraryEntry(c, this.LanguageSpec)));
        }

        /// <summary>
        /// The filter is tested against the raw site paths and codes of the root shelf only, before
        /// wrapping, so it does not reach into nested shelves.
        /// </summary>
        public override LibraryShelf<ILibraryPath, LibraryEntry> Traverse(ILibraryFilter filter)
        {
            var shelf = m_library.Traverse();
            return new LibraryShelf<ILibraryPath, LibraryEntry>(shelf.Path, shelf.GetPaths().Where(p => filter.Matches(p)), shelf.GetCodes().Where(c => filter.Matches(c)).Select(c => new LibraryEntry(c, this.LanguageSpec)));
        }

        public override LibraryShelf<ILibraryPath, LibraryEntry> Traverse(ILibraryPath path, ILibraryFilter filter)
        {
            var shelf = m_library.Traverse(path);
            return new LibraryShelf<ILibraryPath, LibraryEntry>(shelf.Path, shelf.GetPaths().Where(p => filter.Matches(p)), shelf.GetCodes().Where(c => filter.Matches(c)).Select(c => new LibraryEntry(c, this.LanguageSpec)));
        }

        public override LibraryEntry FindCode(ICode code)
        {
            return new LibraryEntry(m_library.FindCode(code), this.LanguageSpec);
        }

        public override LibraryEntry FindCode(Guid id)
        {
            return new LibraryEntry(m_library.FindCode(id), this.LanguageSpec);
        }

        public abstract LanguageSourceLibrary CreateSourceLibrary();

        public abstract bool TryBuild(LibraryBuildContext context, out CompileReference reference, out Diagnosis diagnosis);

        public abstract CompileReference Build(LibraryBuildContext context);

        public virtual IEnumerable<Environments.IPackage> RestorePackages(BuildOptions options)
        {
            // With PreferBasePathResolution set, the folder of the library's base is searched
            // before the options' resolver.
            var pathResolver = CreatePathResolverWithBase(options);
            return this.RestorePackages(pathResolver);
        }

        public virtual IEnumerable<Environments.IPackage> RestorePackages(BuildOptions options, IProgress<ProgressReport> progress)
        {
            var pathResolver = CreatePathResolverWithBase(options);
            return this.RestorePackages(pathResolver, progress);
        }

        public virtual IEnumerable<Environments.IPackage> RestorePackages(IPathResolver resolver)
        {
            if (resolver == null)
                throw new ArgumentNullException(nameof(resolver));

            // Restores unless a restored set is cached; after a restore the cached set is returned
            // without consulting the resolver again.
            if (m_restoredEntrySet == null || !m_entrySetRestored)
            {
                var packageSpecEntrySet = this.QueryPackageSpecEntries();
                return RestorePackages(packageSpecEntrySet, resolver);
            }

            return m_restoredEntrySet ?? Enumerable.Empty<Environments.IPackage>();
        }

        public virtual IEnumerable<Environments.IPackage> RestorePackages(IPathResolver resolver, IProgress<ProgressReport> progress)
        {
            if (resolver == null)
                throw new ArgumentNullException(nameof(resolver));

            // Same caching rule as the overload above, with progress reported only when a restore
            // actually runs.
            if (m_restoredEntrySet == null || !m_entrySetRestored)
            {
                var packageSpecEntrySet = this.QueryPackageSpecEntries();
                return RestorePackages(packageSpecEntrySet, resolver, progress);
            }

            return m_restoredEntrySet ?? Enumerable.Empty<Environments.IPackage>();
        }

        /// <summary>
        /// Restores from the directory part of the base path first, then from the given resolver.
        /// It marks the cache as restored and returns a new HashSet copy, while later cached calls
        /// return the cached set itself.
        /// </summary>
        protected IEnumerable<Environments.IPackage> RestorePackages(PackageSpecEntrySet entrySet, IPathResolver resolver, IProgress<ProgressReport> progress = null)
        {
            var fProgress = progress != null;
            var baseResolver = new SearchPathResolver(Path.GetDirectoryName(Base.ToNormPath())).Else(resolver);
            var packages = new HashSet<Environments.IPackage>();
            if (fProgress)
            {
                m_restoredEntrySet = entrySet.RestorePackages(baseResolver, progress);
            }
            else
            {
                m_restoredEntrySet = entrySet.RestorePackages(baseResolver);
            }
            m_entrySetRestored = true;

            packages.UnionWith(m_restoredEntrySet);
            return packages;
        }

        /// <summary>
        /// Queries rather than restores, and caches into the same field; a later RestorePackages
        /// call restores again when the cached set was only queried.
        /// </summary>
        protected CompilePackageSet QueryPackages(LibraryBuildOptions options)
        {
            // Only a null cache triggers a query, so an already restored set is returned here as
            // is and keeps its restored flag.
            if (m_restoredEntrySet == null)
            {
                var pathResolver = CreatePathResolverWithBase(options);
                var packageSpecEntrySet = this.QueryPackageSpecEntries();
                m_restoredEntrySet = packageSpecEntrySet.QueryPackages(pathResolver);
                // Marks the set as queried, so the next RestorePackages restores instead of
                // reusing it.
                m_entrySetRestored = false;
            }

            return m_restoredEntrySet;
        }

        /// <summary>
        /// Each code is re-wrapped as a source entry for the specifier. The HashSet drops entries
        /// that compare equal, so with three codes each declaring two packages, one of them shared,
        /// the set holds five entries.
        /// </summary>
        protected PackageSpecEntrySet QueryPackageSpecEntries()
        {
            var entrySet = new HashSet<PackageSpecEntry>();
            var codes = GetCodes();

            foreach (var code in codes)
            {
                var sourceEntry = new LibrarySourceEntry(code, this.LanguageSpec);

                foreach (var entry in m_packageSpecifier.Specify(sourceEntry).Entries)
                {
                    entrySet.Add(entry);
                }
            }

            return new PackageSpecEntrySet(entrySet);
        }

        protected IPathResolver CreatePathResolverWithBase(BuildOptions options)
        {
            if (options.PreferBasePathResolution)
                return new SearchPathResolver(Path.GetDirectoryName(Base.ToNormPath())).Else(options.PathResolver);
            else
                return options.PathResolver;
        }

        /// <summary>
        /// The inherited signature, the base Uri text and the name are joined in that order before
        /// StorageCharData turns them into one signature string.
        /// </summary>
        protected string ComputeSignature()
        {
            var signatureBuilder = new StringBuilder(base.Signature);
            signatureBuilder.Append(Base.ToString());
            signatureBuilder.Append(Name);

            return StorageCharData.ComputeSignature(signatureBuilder.ToString());
        }

        protected override void OnLibraryChanged()
        {
            base.OnLibraryChanged();
            // Only the set is cleared; the null check in RestorePackages and QueryPackages then
            // forces a fresh query or restore whatever the flag holds.
            m_restoredEntrySet = null;
        }

        /// <summary>
        /// Reads the same two keys that Write writes. When the language cannot be resolved it
        /// returns false with a null library and reads nothing more.
        /// </summary>
        public static bool TryReadLibrary(IReader reader, out ILanguageLibrary library)
        {
            var baseUri = reader.ReadUri("base");
            var spec = reader.Read<LanguageSpec>("language");

            if (RhinoCode.Languages.TryResolveLanguage(spec, out var language) == true)
            {
                var lib = language.CreateLibrary(baseUri);
                lib.Read(reader);
                library = lib;
                return true;
            }

            library = null;
            return false;
        }

        /// <summary>
        /// Left empty because the base Uri and language are consumed by TryReadLibrary before the
        /// library exists.
        /// </summary>
        public override void Read(IReader reader)
        {
        }

        public override void Write(IWriter writer)
        {
            writer.WriteUri("base", Base);
            writer.Write("language", LanguageSpec);
        }

        /// <summary>
        /// Site library with no storage behind it that reports nothing as hidden, so
        /// EmptyStoredLibrary has a site to forward to.
        /// </summary>
        protected class EmptySiteLibrary : Library<ILibraryPath, LibrarySourceEntry>, IStorageSiteLibrary
        {
            public bool EnumerateHidden { get; set; }

            public LanguageSpec LanguageSpec { get; } = LanguageSpec.Any;

            public bool IsHidden(ILibraryPath path)
            {
                return false;
            }

            public bool IsHidden(ICode code)
            {
                return false;
            }

            protected override ILibraryPath CreatePath(Uri uri)
            {
                return new LibraryPath(uri);
            }

            protected override ILibraryShelf<ILibraryPath, LibrarySourceEntry> CreateShelf(ILibraryPath path, IEnumerable<ILibraryPath> paths, IEnumerable<LibrarySourceEntry> codes)
            {
                return new LibraryShelf<ILibraryPath, LibrarySourceEntry>(path, paths, codes);
            }
        }

        protected class EmptyStoredLibrary : LanguageStoredLibrary
        {
            public EmptyStoredLibrary()
            {
                // Sets the inherited fields directly, because the private base constructor queries
                // no storage site.
                m_base = RhinoCode.Base;
                m_library = new EmptySiteLibrary();
            }

            public override LanguageSourceLibrary CreateSourceLibrary()
            {
                return LanguageSourceLibrary.Empty;
            }

            public override CompileReference Build(LibraryBuildContext context)
            {
                throw new NotSupportedException();
            }

            /// <summary>
            /// Always fails with Diagnosis.Empty, while Build throws NotSupportedException.
            /// </summary>
            public override bool TryBuild(LibraryBuildContext context, out CompileReference reference, out Diagnosis diagnosis)
            {
                reference = null;
                diagnosis = Diagnosis.Empty;
                return false;
            }
        }
    }
}
