/*
 * Stands in for a language stored library that is created only on first use: Read keeps the whole
 * serialized element and pulls out the base Uri, name and language spec. GetLibrary then resolves
 * the language, creates the library and feeds it the kept element. All library members are
 * forwarded to GetLibrary, so any call, including Signature, can trigger that creation. If
 * creation has not happened, Write emits the kept element unchanged; after creation it writes the
 * library's own state.
 */
using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Languages
{
    public class LanguageStoredLibraryProxy : LanguageLibraryProxy<ILibraryShelf<ILibraryPath, LibraryEntry>, ILibraryPath, LibraryEntry, LanguageStoredLibrary>, ILanguageLibraryProxy
    {
        /// <summary>
        /// Raw serialized element kept until the library is created from it, then cleared.
        /// </summary>
        protected Element m_data;

        [DataConstructor]
        public LanguageStoredLibraryProxy() { }

        public LanguageStoredLibraryProxy(Uri baseUri, LanguageSpec spec)
            : base(baseUri, spec, LanguageStoredLibrary.Empty) { }

        public LanguageStoredLibraryProxy(Uri baseUri, LanguageSpec spec, LanguageStoredLibrary library) 
            : base(baseUri, spec, library) { }

        public LanguageStoredLibraryProxy(LanguageStoredLibrary library) : base(library) { }

        public override IEnumerable<IPackage> RestorePackages(BuildOptions options)
        {
            return GetLibrary().RestorePackages(options);
        }

        public override IEnumerable<IPackage> RestorePackages(BuildOptions options, IProgress<ProgressReport> progress)
        {
            return GetLibrary().RestorePackages(options, progress);
        }

        public override IEnumerable<IPackage> RestorePackages(IPathResolver resolver)
        {
            return GetLibrary().RestorePackages(resolver);
        }

        public override IEnumerable<IPackage> RestorePackages(IPathResolver resolver, IProgress<ProgressReport> progress)
        {
            return GetLibrary().RestorePackages(resolver, progress);
        }

        public override bool TryBuild(LibraryBuildContext context, out CompileReference reference, out Diagnostics.Diagnosis diagnosis)
        {
            return GetLibrary().TryBuild(context, out reference, out diagnosis);
        }

        public override CompileReference Build(LibraryBuildContext context)
        {
            return GetLibrary().Build(context);
        }

        public override bool ContainsCode(ICode code)
        {
            return GetLibrary().ContainsCode(code);
        }

        public override bool ContainsCode(Guid id)
        {
            return GetLibrary().ContainsCode(id);
        }

        public override LibraryEntry FindCode(ICode code)
        {
            return GetLibrary().FindCode(code);
        }

        public override LibraryEntry FindCode(Guid id)
        {
            return GetLibrary().FindCode(id);
        }

        public override IEnumerable<ILibraryPath> GetPaths()
        {
            return GetLibrary().GetPaths();
        }

        public override IEnumerable<ILibraryPath> GetPaths(ILibraryPath path)
        {
            return GetLibrary().GetPaths(path);
        }

        public override IEnumerable<LibraryEntry> GetCodes()
        {
            return GetLibrary().GetCodes();
        }

        public override IEnumerable<LibraryEntry> GetCodes(ILibraryPath path)
        {
            return GetLibrary().GetCodes(path);
        }

        public override ILibraryShelf<ILibraryPath, LibraryEntry> Traverse()
        {
            return GetLibrary().Traverse();
        }

        public override ILibraryShelf<ILibraryPath, LibraryEntry> Traverse(ILibraryPath path)
        {
            return GetLibrary().Traverse(path);
        }

        public override ILibraryShelf<ILibraryPath, LibraryEntry> Traverse(ILibraryFilter filter)
        {
            return GetLibrary().Traverse(filter);
        }

        public override ILibraryShelf<ILibraryPath, LibraryEntry> Traverse(ILibraryPath path, ILibraryFilter filter)
        {
            return GetLibrary().Traverse(path, filter);
        }

        public override string Signature => GetLibrary().Signature;

        /// <summary>
        /// Exposes the lazily created library through the interface, creating it if needed.
        /// </summary>
        ILanguageLibrary ILanguageLibraryProxy.GetLibrary()
        {
            return GetLibrary();
        }

        /// <summary>
        /// When the language cannot be resolved, Empty is returned without being stored, so a later
        /// call tries again. A creation or read failure is logged and stores Empty, so later calls
        /// do not retry.
        /// </summary>
        protected override LanguageStoredLibrary GetLibrary()
        {
            if (m_library == null)
            {
                if (RhinoCode.Languages.TryResolveLanguage(m_spec, out var language) == false)
                    return LanguageStoredLibrary.Empty;

                try
                {
                    m_library = language.CreateLibrary(m_base);
                    m_library.Read(m_data.ToReader());
                    // Clearing the element switches Write to serializing the created library
                    // instead.
                    m_data = null;
                }
                catch (Exception e)
                {
                    RhinoCode.Logger.Error($"Error creating language stored library ({m_spec}:{m_name}) | {e}");
                    m_library = LanguageStoredLibrary.Empty;
                }
            }

            return m_library;
        }

        public override void Read(IReader reader)
        {
            // The whole element is captured before the individual keys are read, so it can be
            // replayed into the library later.
            m_data = reader.ToElement();
            var baseUri = reader.ReadUri("base");
            // Name and base are derived from the Uri the same way the stored library's constructor
            // derives them.
            m_name = baseUri.GetName().ToNormFilePath();
            m_base = baseUri.ToCollectionUri();
            m_spec = reader.Read<LanguageSpec>("language");
        }

        public override void Write(IWriter writer)
        {
            // Copied to a local so the null check and the write see the same element; when a
            // language never resolved, its data is written back exactly as read.
            var data = m_data;
            if (data != null)
            {
                using (var dw = writer.ToElement())
                {
                    dw.Write(data);
                }
            }
            else
            {
                GetLibrary().Write(writer);
            }
        }
    }
}
