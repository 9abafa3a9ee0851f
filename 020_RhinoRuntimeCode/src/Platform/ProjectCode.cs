using System;
using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Platform
{
  /// <summary>
  /// Base support for managing source code within a <see cref="IProject"/>.
  /// </summary>
  public abstract class ProjectCode : Template
  {
    /// <summary>
    /// Create a new instance of a <see cref="ProjectCode"/>.
    /// </summary>
    public abstract ProjectCode Duplicate();

    /// <inheritdoc />
    public override Code CreateCode()
    {
      // The latest matching language builds the code with this id and its storage uri.
      var code = RhinoCode.Languages.QueryLatest(this, true)
        .CreateCode(Id, Uri.GetStorage());
      
      // The title is copied only when the created code already has one.
      if (code.HasTitle())
      {
        code.Title = Title;
      }
      
      return code;
    }
    
    /// <summary>
    /// Provides a `read-only` language code data format.
    /// </summary>
    public bool IsReadOnly { get; protected set; }

    /// <summary>
    /// Flags the `code` as having a legacy format.
    /// </summary>
    public bool IsLegacy { get; protected set; }

    /// <summary>
    /// An event that occurs when a code changes.
    /// </summary>
    public event ProjectCodeChangedHandler? Changed;
    
    /// <summary>
    /// Optional code image definitions.
    /// </summary>
    public ImageSet Image { get; protected set; } = ImageSet.Empty;

    /// <summary>
    /// Flag if a code can be executed in the designer.
    /// </summary>
    public bool CanExecute { get; protected set; } = true;

    /// <summary>
    /// Flag if a code can be published in the designer.
    /// </summary>
    public bool CanPublish { get; protected set; } = true;

    /// <inheritdoc />
    [DataConstructor]
    protected ProjectCode()
    {
    }

    public ProjectCode(Uri uri, string title)
    {
      if (uri == null) throw new ArgumentNullException(nameof(uri));
      // An empty title is rejected as well as a null one.
      if (string.IsNullOrEmpty(title)) throw new ArgumentNullException(nameof(title));
      Uri = uri;
      Title = title;
      SetLanguageSpec();
    }

    public ProjectCode(Uri uri)
    {
      if (uri == null) throw new ArgumentNullException(nameof(uri));
      Uri = uri;
      SetTitle(Uri);
      SetLanguageSpec();
    }
    
    public ProjectCode(ICode code)
    {
      Uri = code.Uri;
      // Codes without a uri are rejected because project paths depend on it.
      if (Uri == null)
        throw new ProjectException(@"Code does not have a valid uri");
      Id = code.Id;
      LanguageSpec = code.LanguageSpec;
      // If the code has no title, one is derived from the last part of the uri.
      Title = code.Title ?? Uri.GetEndpointTitle();
    }

    public ProjectCode(ProjectCode code)
      : this((ICode)code)
    {
      // set optional properties
      Image = code.Image;
      IsReadOnly = code.IsReadOnly;
      IsLegacy = code.IsLegacy;
      CanExecute = code.CanExecute;
      CanPublish = code.CanPublish;
    }

    public ProjectCode ToRelativeCode(Uri projectUri)
    {
      // A relative project uri returns this same instance, not a copy.
      var dup = this;
      if (projectUri.IsAbsoluteUri)
      {
        dup = Duplicate();
        // Only uris inside the project folder are made relative; others stay absolute.
        if (Uri.IsAbsoluteUri && projectUri.IsBaseOf(dup.Uri))
          dup.Uri = projectUri.GetRelativeUri(dup.Uri);
      }

      return dup;
    }

    public ProjectCode ToAbsoluteCode(Uri projectUri)
    {
      var dup = this;
      if (projectUri.IsAbsoluteUri)
      {
        dup = Duplicate();
        if (!Uri.IsAbsoluteUri)
          dup.Uri = new Uri(projectUri, Uri);
      }

      return dup;
    }

    /// <inheritdoc />
    public override bool Equals(ICode? other)
    {
      if (other == null) return false;
      if (Id != other.Id) return false;
      // Uris are compared only when this code has a uri; otherwise matching ids are enough.
      if (this.HasUri() && !this.EqualsUri(other))
        return false;
      return true;
    }

    protected virtual void OnCodeChanged()
    {
      Changed?.Invoke(Id);
    }

    
    public override void Read(IReader reader)
    {
      // all code types must have a unique guid
      ReadId(reader);
      // and language specification
      ReadLanguageSpec(reader);
      // and optional title
      ReadTitle(reader);
      // and optional uri path
      ReadUri(reader);

      // Missing flags keep their defaults: readOnly and legacy false, canRun and canPublish true.
      if (reader.TryReadBoolean("readOnly", out var readOnly))
        IsReadOnly = readOnly;
      if (reader.TryReadBoolean("legacy", out var legacy))
        IsLegacy = legacy;
      if (reader.TryReadBoolean("canRun", out var canRun))
        CanExecute = canRun;
      if (reader.TryReadBoolean("canPublish", out var canPublish))
        CanPublish = canPublish;
      if (reader.TryRead<ImageSet>("image", out var img))
        Image = img;
    }

    public override void Write(IWriter writer)
    {
      // store id, language specification,
      WriteId(writer);
      WriteLanguageSpec(writer);

      // title and uri are optional
      WriteTitle(writer);
      WriteUri(writer);

      // write optional properties
      if (IsReadOnly) writer.WriteBoolean("readOnly", IsReadOnly);
      if (IsLegacy) writer.WriteBoolean("legacy", IsLegacy);
      if (!CanExecute) writer.WriteBoolean("canRun", CanExecute);
      if (!CanPublish) writer.WriteBoolean("canPublish", CanPublish);
      if (Image.HasImage) writer.Write("image", Image);
    }
  }
}
