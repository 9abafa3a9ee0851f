/*
 * Defers building a source-code library until something first needs it, then forwards every query,
 * build and package-restore call to it. Read captures the whole serialized element along with the
 * name, base and language spec, without resolving the language. The first call to GetLibrary
 * resolves the language, creates the library, feeds it the captured element and drops that
 * element. Write either replays the captured element unchanged or, once the library exists, asks
 * the library to write itself.
 */
using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Diagnostics;
using Rhino.Runtime.Code.Extensions;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Languages
{
  public class LanguageSourceLibraryProxy
    : LanguageLibraryProxy<ILibraryShelf<ILibraryPath, LibrarySourceEntry>, ILibraryPath, LibrarySourceEntry, LanguageSourceLibrary>, ILanguageLibraryProxy
  {
    /// <summary>
    /// Raw serialized payload captured by Read; it is held only until GetLibrary has fed it to a
    /// new library, and then it is set to null.
    /// </summary>
    protected Element m_data;

    [DataConstructor]
    public LanguageSourceLibraryProxy()
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="LanguageSourceLibraryProxy"/> class.
    /// </summary>
    /// <param name="name">Name of the referenced library.</param>
    /// <param name="spec">The language this library is represented in.</param>
    public LanguageSourceLibraryProxy(string name, LanguageSpec spec) :
      base(new Uri($"{RhinoCode.Base}{spec.Taxon.ToUri()}libs/proxies/{name}"), spec, LanguageSourceLibrary.Empty)
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="LanguageSourceLibraryProxy"/> class.
    /// </summary>
    /// <param name="name">Name of the referenced library.</param>
    /// <param name="spec">The language this library is represented in.</param>
    /// <param name="library">The actual referenced library.</param>
    public LanguageSourceLibraryProxy(string name, LanguageSpec spec, LanguageSourceLibrary library) :
      base(new Uri($"{RhinoCode.Base}{spec.Taxon.ToUri()}libs/proxies/{name}"), spec, library)
    {
    }

    public LanguageSourceLibraryProxy(LanguageSourceLibrary library) : base(library)
    {
    }

    /// <summary>
    /// Each override below goes through GetLibrary, so whichever member is called first triggers
    /// creation of the library.
    /// </summary>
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

    public override bool TryBuild(LibraryBuildContext context, out CompileReference reference, out Diagnosis diagnosis)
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

    public override LibrarySourceEntry FindCode(ICode code)
    {
      return GetLibrary().FindCode(code);
    }

    public override LibrarySourceEntry FindCode(Guid id)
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

    public override IEnumerable<LibrarySourceEntry> GetCodes()
    {
      return GetLibrary().GetCodes();
    }

    public override IEnumerable<LibrarySourceEntry> GetCodes(ILibraryPath path)
    {
      return GetLibrary().GetCodes(path);
    }

    public override ILibraryShelf<ILibraryPath, LibrarySourceEntry> Traverse()
    {
      return GetLibrary().Traverse();
    }

    public override ILibraryShelf<ILibraryPath, LibrarySourceEntry> Traverse(ILibraryPath path)
    {
      return GetLibrary().Traverse(path);
    }

    public override ILibraryShelf<ILibraryPath, LibrarySourceEntry> Traverse(ILibraryFilter filter)
    {
      return GetLibrary().Traverse(filter);
    }

    public override ILibraryShelf<ILibraryPath, LibrarySourceEntry> Traverse(ILibraryPath path, ILibraryFilter filter)
    {
      return GetLibrary().Traverse(path, filter);
    }

    /// <summary>
    /// Explicit interface implementation that hands out the same lazily created library under the
    /// ILanguageLibrary type.
    /// </summary>
    ILanguageLibrary ILanguageLibraryProxy.GetLibrary()
    {
      return GetLibrary();
    }

    protected override LanguageSourceLibrary GetLibrary()
    {
      if (m_library == null)
      {
        // When the language cannot be resolved, Empty is returned but not stored in m_library, so
        // a later call tries again.
        if (!RhinoCode.Languages.TryResolveLanguage(m_spec, out var language, null))
          return LanguageSourceLibrary.Empty;

        try
        {
          m_library = language.CreateLibrary(m_name);
          // The library is filled from the captured element; clearing m_data afterwards makes
          // Write serialize the live library instead.
          m_library.Read(m_data.ToReader());
          m_data = null;
        }
        catch (Exception e)
        {
          RhinoCode.Logger.Error($"Error creating language source library ({m_spec}:{m_name}) | {e}");
          // A creation or read failure is logged and Empty is cached, so later calls return it
          // without trying again.
          m_library = LanguageSourceLibrary.Empty;
        }
      }

      return m_library;
    }

    public override void Read(IReader reader)
    {
      // The whole element is captured before the individual fields are read, so the complete
      // payload can be handed to the library later.
      m_data = reader.ToElement();
      m_name = reader.ReadString("name");
      // The base URI read from the data is normalized with ToCollectionUri before it is stored.
      m_base = reader.ReadUri("base").ToCollectionUri();
      m_spec = reader.Read<LanguageSpec>("language");
    }

    public override void Write(IWriter writer)
    {
      //can only be read once at this stage
      var data = m_data;
      // A non-null m_data means the library has not been created yet, so the captured element is
      // written back as it was, without resolving the language.
      if (data != null)
      {
        using var sw = writer.ToElement();
        sw.Write(data);
      }
      else
      {
        GetLibrary().Write(writer);
      }
    }
  }
}
