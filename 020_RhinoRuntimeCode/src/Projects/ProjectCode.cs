using System;
using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Projects
{
  public abstract class ProjectCode
    : StorageEntry
  {
    public abstract ProjectCode Clone();

    public abstract void Relink(Uri uri);

    /// <summary>
    /// Creates a new <see cref="Code"/> with the same values
    /// </summary>
    /// <returns></returns>
    public override Code CreateCode()
    {
      var newCode = base.CreateCode();
      // The copy takes this code's Title, with StorageTitlePrevails turned off.
      newCode.StorageTitlePrevails = false;
      newCode.Title = Title;
      return newCode;
    }

    /// <summary>
    /// Gets the exposure of the code within the program
    /// </summary>
    public ProjectCodeExposure Exposure { get; protected set; }

    /// <summary>
    /// Whether or not this code has an image to show
    /// </summary>
    public ImageSet Image { get; protected set; } = ImageSet.Empty;

    public bool CanExecute { get; protected set; } = true;

    #region Data construction

    /// <summary>
    /// Constructs a new program code
    /// </summary>
    [DataConstructor]
    protected ProjectCode()
    {
    }

    /// <summary>
    /// Constructs a new code that has no language defined
    /// </summary>
    /// <param name="uri">The <see cref="Uri"/> to the source of the code</param>
    /// <param name="title">The user-friendly title</param>
    public ProjectCode(Uri uri, string title)
    {
      Uri = uri ?? throw new ArgumentNullException(nameof(uri));
      // Null and empty titles both throw ArgumentNullException.
      if (string.IsNullOrEmpty(title))
        throw new ArgumentNullException(nameof(title));
      Title = title;
      SetLanguageSpec();
    }

    /// <summary>
    /// Constructs a new reference to code that has no language defined
    /// </summary>
    /// <param name="uri">The <see cref="Uri"/> to the source of the code</param>
    public ProjectCode(Uri uri)
    {
      Uri = uri ?? throw new ArgumentNullException(nameof(uri));
      // The title is derived from the URI.
      SetTitle(Uri);
      SetLanguageSpec();
    }

    /// <summary>
    /// Constructs a new program code
    /// </summary>
    /// <param name="spec">The <see cref="LanguageSpec"/> of the code</param>
    /// <param name="uri">The <see cref="Uri"/> to the source of the code</param>
    /// <param name="title">The user-friendly title</param>
    public ProjectCode(LanguageSpec spec, Uri uri, string title)
    {
      Uri = uri ?? throw new ArgumentNullException(nameof(uri));
      if (string.IsNullOrEmpty(title))
        throw new ArgumentNullException(nameof(title));

      Uri = uri;
      Title = title;
      LanguageSpec = spec;
    }

    /// <summary>
    /// Constructs a new reference to code
    /// </summary>
    /// <param name="spec">The <see cref="LanguageSpec"/> of the code</param>
    /// <param name="uri">The <see cref="Uri"/> to the source of the code</param>
    public ProjectCode(LanguageSpec spec, Uri uri)
    {
      Uri = uri ?? throw new ArgumentNullException(nameof(uri));
      SetTitle(Uri);
      LanguageSpec = spec;
    }

    /// <summary>
    /// Constructs a new code
    /// </summary>
    /// <param name="code">The code to copy from</param>
    public ProjectCode(ProjectCode code): this((ICode)code)
    {
      // The base constructor copies id, URI, language and title; the project-only members are
      // copied here.
      Image = code.Image;
      CanExecute = code.CanExecute;
      Exposure = code.Exposure;
    }

    /// <summary>
    /// Constructs a new code
    /// </summary>
    /// <param name="code">The code to copy from</param>
    public ProjectCode(ICode code)
    {
      Uri = code.Uri;
      // A code without a URI is rejected. The title falls back to the URI's name when the source
      // has none.
      if(Uri is null)
        throw new ProjectException("Code does not have a valid uri");

      // The Id is copied, so the new code compares equal to its source.
      Id = code.Id;
      LanguageSpec = code.LanguageSpec;
      Title = code.Title ?? code.Uri.GetName();
    }

    #endregion

    #region Path relativity

    public ProjectCode ToRelativeCode(Uri projectUri)
    {
      // When projectUri is relative this same instance is returned, not a clone. Callers must not
      // mutate the result in that case.
      var codeRef = this;

      if (projectUri.IsAbsoluteUri)
      {
        // With an absolute project URI a clone is always returned. Its URI is rewritten only when
        // the code URI is absolute and lies under the project URI.
        codeRef = Clone();
        if (Uri.IsAbsoluteUri && projectUri.IsBaseOf(codeRef.Uri))
          codeRef.Uri = projectUri.GetRelativeUri(codeRef.Uri);
      }
      return codeRef;
    }

    public ProjectCode ToAbsoluteCode(Uri projectUri)
    {
      var codeRef = this;

      if (projectUri.IsAbsoluteUri)
      {
        codeRef = Clone();
        if (!Uri.IsAbsoluteUri)
          codeRef.Uri = new Uri(projectUri, Uri);
      }
      return codeRef;
    }

    #endregion Path relativity

    /// <summary>
    /// Equality uses Id only; title, URI and language are ignored.
    /// </summary>
    public override bool Equals(ICode other) 
      => other != null && Id == other.Id;

    #region Serialization support

    /// <summary>
    /// Reads serialized data for a code
    /// </summary>
    /// <param name="reader">An <see cref="IReader"/> implementation that provides serialization support</param>
    /// <exception cref="CodeException">thrown when some aspect of deserialization fails for the code</exception> 
    public override void Read(IReader reader)
    {
      // The member names and their order must stay in step with Write.
      ReadId(reader, "id");
      ReadLanguageSpec(reader, "language");
      ReadTitle(reader, "title");
      ReadUri(reader, "uri");
      ReadCanExecute(reader, "canRun");
      ReadExposure(reader, "exposure");
      ReadImage(reader, "image");
    }

    /// <summary>
    /// Reads whether this <see cref="ProjectCode"/> can execute
    /// </summary>
    /// <param name="reader">An <see cref="IReader"/> implementation that provides serialization support</param>
    /// <param name="name">The name of the <see cref="CanExecute"/> member to read</param>
    protected virtual void ReadCanExecute(IReader reader, string name)
    {
      if (reader.TryReadBoolean(name, out var run))
        CanExecute = run;
    }

    /// <summary>
    /// Reads the exposure of this code, including the older legacy format
    /// </summary>
    /// <param name="reader">An <see cref="IReader"/> implementation that provides serialization support</param>
    /// <param name="name">The name of the <see cref="Exposure"/> member to read</param>
    protected virtual void ReadExposure(IReader reader, string name)
    {
      // The legacy member takes precedence; when it is present, the named exposure member is not
      // read at all. The keys legacy and canPublish are fixed and ignore name.
      if (reader.TryReadBoolean("legacy", out var legacy))
      {
        Exposure = legacy
       ? ProjectCodeExposure.ExposeLegacy
       : ProjectCodeExposure.Expose;
        // process old format
        if(reader.TryReadBoolean("canPublish", out var canPublish) && !canPublish)
          Exposure = ProjectCodeExposure.Exclude;
      }
      else if (reader.TryReadEnum(name, out ProjectCodeExposure exp))
        Exposure = exp;
    }

    /// <summary>
    /// Read the <see cref="Image"/> of the code
    /// </summary>
    /// <param name="reader">An <see cref="IReader"/> implementation that provides serialization support</param>
    /// <param name="name">The name of the <see cref="Image"/> member to read</param>

    protected virtual void ReadImage(IReader reader, string name)
    {
      if (reader.TryRead<ImageSet>(name, out var image))
        Image = image;
    }

    /// <summary>
    /// Writes serialized data for a code
    /// </summary>
    public override void Write(IWriter writer)
    {
      WriteId(writer, "id");
      WriteLanguageSpec(writer, "language");
      WriteTitle(writer, "title");
      WriteUri(writer, "uri");
      WriteCanExecute(writer, "canRun");
      WriteExposure(writer, "exposure");
      WriteImage(writer, "image");
    }

    /// <summary>
    /// Writes whether or not this <see cref="ProjectCode"/> can execute
    /// </summary>
    /// <param name="writer">An <see cref="IWriter"/> implementation that provides serialization support</param>
    /// <param name="name">The name of the <see cref="CanExecute"/> member to write</param>
    protected virtual void WriteCanExecute(IWriter writer, string name)
    {
      // Only false is written. ReadCanExecute leaves the default true when the member is absent,
      // so the value round-trips.
      if (!CanExecute)
        writer.WriteBoolean(name, CanExecute);
    }

    /// <summary>
    /// Writes the exposure of this code when it is not normal
    /// </summary>
    /// <param name="writer">An <see cref="IWriter"/> implementation that provides serialization support</param>
    /// <param name="name">The name of the <see cref="Exposure"/> member to write</param>
    protected virtual void WriteExposure(IWriter writer, string name)
    {
      // Normal is omitted; on read an absent member leaves Exposure unchanged.
      if (Exposure != ProjectCodeExposure.Expose)
        writer.WriteEnum(name, Exposure);
    }

    /// <summary>
    /// Write the <see cref="Image"/> of the code
    /// </summary>
    /// <param name="writer">An <see cref="IWriter"/> implementation that provides serialization support</param>
    /// <param name="name">The name of the <see cref="Image"/> member to write</param>
    protected virtual void WriteImage(IWriter writer, string name)
    {
      // Written only with an image; an absent member keeps the ImageSet.Empty default on read.
      if (Image.HasImage)
        writer.Write(name, Image);
    }

    #endregion Serialization support
  }
}
