/*
 * Templates carry an id, language spec, title, text, Uri and parameter lists, which subclasses
 * fill in and turn into Code through the abstract CreateCode. Subclasses can build code from Text
 * or from the storage behind the Uri, using helpers that log failures and return false. Read and
 * Write handle each field under a fixed key, and Write omits fields that are empty or unset. The
 * nested Storage exposes the template's own Text as a storage backend, so saving through it
 * rewrites Text and refreshes the language spec.
 */
using System;
using System.Linq;

using Rhino.Runtime.Code;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

using ICode = Rhino.Runtime.Code.ICode;

namespace Rhino.Runtime.Code
{

  /// <summary>
  /// Represents a generic template, agnostic of language.
  /// </summary>
  public abstract class Template : ICode
  {

    /// <summary>
    /// Each template gets a fresh id at construction; Read may replace it, and Storage rejects a
    /// template whose id is Guid.Empty.
    /// </summary>
    public Guid Id { get; protected set; } = Guid.NewGuid();

    /// <summary>
    /// Starts as Any, so HasLanguageSpec reports false and Write omits the spec until one is set.
    /// </summary>
    public LanguageSpec LanguageSpec { get; protected set; } = LanguageSpec.Any;

    public string Title { get; protected set; } = string.Empty;

    public string Description { get; protected set; } = string.Empty;

    public string Text { get; protected set; } = string.Empty;

    /// <summary>
    /// Inputs and Outputs start as empty lists, which WriteInputs and WriteOutputs rely on when
    /// calling Any().
    /// </summary>
    public System.Collections.Generic.IEnumerable<Param> Inputs { get; protected set; } = new System.Collections.Generic.List<Param>();

    public System.Collections.Generic.IEnumerable<Param> Outputs { get; protected set; } = new System.Collections.Generic.List<Param>();

    /// <summary>
    /// Stays null until set, and the storage-based creation helpers then do nothing.
    /// </summary>
    public Uri Uri { get; protected set; }

    /// <summary>
    /// Create new instance of code based on this template.
    /// </summary>
    public abstract Code CreateCode();

    /// <summary>
    /// Create new instance of code based on this template,
    /// using a specific id for that code.
    /// </summary>
    public Code CreateCode(Guid id)
    {
      // The id is assigned after creation, overwriting whatever id the subclass's CreateCode gave.
      var code = CreateCode();
      code.Id = id;
      return code;
    }

    /// <summary>
    /// Attempt creating an instance of code based on this template,
    /// returning success or failure.
    /// </summary>
    public bool TryCreateCode(out Code code)
    {
      // Any exception from the subclass is swallowed; code is null on failure.
      try
      {
        code = CreateCode();
        return true;
      }
      catch
      {
        code = default;
        return false;
      }
    }

    /// <summary>
    /// Attempt creating an instance of code based on this template,
    /// using a specific id for that code, returning success or failure.
    /// </summary>
    public bool TryCreateCode(Guid id, out Code code)
    {
      try
      {
        code = CreateCode(id);
        return true;
      }
      catch
      {
        code = default;
        return false;
      }
    }

    /// <summary>
    /// Recomputed on every access from Text and the parameters through
    /// ICodeExtensions.ComputeSignature.
    /// </summary>
    public virtual string Signature => this.ComputeSignature();

    protected virtual void SetLanguageSpec()
    {
      // Asks the language registry to derive the spec from this template's current state.
      LanguageSpec = RhinoCode.Languages.QuerySpec(this);
    }

    protected virtual void SetTitle(Uri uri)
    {
      // A null Uri leaves the title unchanged.
      if (uri is null) return;
      Title = uri.GetName();
    }

    protected virtual void SetText(IStorage storage)
    {
      if (storage is null) return;
      // Loads the whole storage synchronously and replaces Text with its characters; a null
      // storage leaves Text unchanged.
      Text = StorageCharData.GetCharacters(storage.Load().Data);
    }

    /// <summary>
    /// Attempt creating an instance of code based on this template,
    /// using the given language, returning success or failure.
    /// </summary>
    protected bool TryCreateCodeFromStorage(ILanguage language, out Code code)
    {
      code = null;
      // Without a Uri nothing is attempted and nothing is logged.
      if (Uri is not null)
      {
        try
        {
          // The code keeps this template's Id; failures in resolving storage or creating code are
          // logged with the Uri and become false.
          code = language.CreateCode(Id, Uri.GetStorage());
          return true;
        }
        catch (Exception e)
        {
          RhinoCode.Logger.Error($"Error reading code storage @ {Uri} | {e}");
        }
      }
      return false;
    }

    /// <summary>
    /// Attempt creating an instance of code based on this template,
    /// using the given language, returning success or failure,
    /// along with the last write timestamp from the underlying storage.
    /// </summary>
    protected bool TryCreateCodeFromStorage(ILanguage language, out Code code, out DateTime timestamp)
    {
      code = null;
      timestamp = default;

      if (this.HasUri())
      {

        try
        {
          var storage = Uri.GetStorage();
          code = language.CreateCode(Id, storage);
          // The timestamp is read only after creation succeeds, so on failure it stays
          // default(DateTime).
          timestamp = storage.GetLastWrite();
          return true;
        }
        catch (Exception e)
        {
          RhinoCode.Logger.Error($"Error reading code storage @ {Uri} | {e}");
        }

      }
      return false;
    }

    /// <summary>
    /// Attempt creating an instance of code based on this template,
    /// using the given language, returning success or failure.
    /// </summary>
    protected bool TryCreateCodeFromText(ILanguage language, out Code code)
    {
      code = null;
      try
      {
        // Builds from the in-memory Text, not the Uri, so it works for templates without storage.
        code = language.CreateCode(Id, Text);
        return true;
      }
      catch (Exception e)
      {
        RhinoCode.Logger.Error($"Error creating code from text | {e}");
      }
      return false;
    }

    #region Comparisons

    public virtual int CompareTo(ICode other)
    {
      // Any template sorts after null.
      if (other is null)
      {
        return 1;
      }
      // An empty title sorts before any titled code, and equal to another untitled one.
      if (string.IsNullOrEmpty(Title))
      {
        return string.IsNullOrEmpty(other.Title) ? 0 : -1;
      }
      // string.CompareTo compares with the current culture; a null other title makes it return 1.
      return Title.CompareTo(other.Title);
    }

    public virtual bool Equals(ICode other)
    {
      // Identity is by Id alone: any ICode with the same Id counts as equal, whatever its title,
      // text or language.
      return other is not null
        && Id == other.Id;
    }

    public override bool Equals(object obj)
    {
      if (obj is null) return false;
      if (ReferenceEquals(this, obj)) return true;
      return Equals(obj as ICode);
    }

    public override int GetHashCode()
    {
      // Hashing by Id keeps GetHashCode consistent with Equals.
      return Id.GetHashCode();
    }

    public override string ToString()
    {
      var name = string.IsNullOrEmpty(Title) ? Id.ToString() : Title;
      // A template titled Hello with a Uri prints "Hello" @ followed by the Uri; an untitled one
      // prints its quoted id.
      return Uri is not null ? $"\"{name}\" @ {Uri}" : $"\"{name}\"";
    }

    #endregion

    #region Serialization

    public virtual void Read(IReader reader)
    {

      // Each field overwrites the current value only when its key is present, so missing keys keep
      // the constructor defaults.
      ReadId(reader, "id");
      ReadLanguageSpec(reader, "language");
      ReadTitle(reader, "title");
      ReadText(reader, "text");
      ReadUri(reader, "uri");
      ReadInputs(reader, "inputs");
      ReadOutputs(reader, "outputs");
    }

    protected virtual void ReadLanguageSpec(IReader reader, string name)
    {
      if (reader.TryRead<LanguageSpec>(name, out var spec))
      {
        LanguageSpec = spec;
      }
    }

    protected virtual void ReadId(IReader reader, string name)
    {
      if (reader.TryReadGuid(name, out var guid))
      {
        Id = guid;
      }
    }

    protected virtual void ReadTitle(IReader reader, string name)
    {
      if (reader.TryReadString(name, out var val))
      {
        Title = val;
      }
    }

    protected virtual void ReadText(IReader reader, string name)
    {
      if (reader.TryReadString(name, out var val))
      {
        // Text is stored Base64-encoded and decoded here, mirroring WriteText.
        Text = StorageCharData.StringFromBase64Chars(val);
      }
    }

    protected virtual void ReadUri(IReader reader, string name)
    {
      if (reader.TryReadUri(name, out var val))
      {
        Uri = val;
      }
    }

    protected virtual void ReadInputs(IReader reader, string name)
    {
      if (reader.TryReadArray<Param>(name, out var inputs))
      {
        Inputs = inputs;
      }
    }

    protected virtual void ReadOutputs(IReader reader, string name)
    {
      if (reader.TryReadArray<Param>(name, out var outputs))
      {
        Outputs = outputs;
      }
    }

    public virtual void Write(IWriter writer)
    {

      // These keys must match the ones Read expects, or saved data loads back with defaults.
      WriteId(writer, "id");
      WriteLanguageSpec(writer, "language");
      WriteTitle(writer, "title");
      WriteText(writer, "text");
      WriteUri(writer, "uri");
      WriteInputs(writer, "inputs");
      WriteOutputs(writer, "outputs");
    }

    protected virtual void WriteLanguageSpec(IWriter writer, string name)
    {
      if (this.HasLanguageSpec())
      {
        writer.Write(name, LanguageSpec);
      }
    }

    protected virtual void WriteId(IWriter writer, string name)
    {
      if (this.HasId())
      {
        writer.WriteGuid(name, Id);
      }
    }

    protected virtual void WriteTitle(IWriter writer, string name)
    {
      if (this.HasTitle())
      {
        writer.WriteString(name, Title);
      }
    }

    protected virtual void WriteText(IWriter writer, string name)
    {
      if (this.HasText())
      {
        // Whitespace-only text is not written, since HasText treats it as empty, so after Read it
        // comes back as string.Empty.
        writer.WriteString(name, StorageCharData.ToBase64(Text));
      }
    }

    protected virtual void WriteUri(IWriter writer, string name)
    {
      if (this.HasUri())
      {
        writer.WriteUri(name, Uri);
      }
    }

    protected virtual void WriteInputs(IWriter writer, string name)
    {
      // Requires Inputs to be non-null; an empty list writes nothing.
      if (Inputs.Any())
      {
        writer.WriteArray(name, Inputs);
      }
    }

    protected virtual void WriteOutputs(IWriter writer, string name)
    {
      if (Outputs.Any())
      {
        writer.WriteArray(name, Outputs);
      }
    }
    #endregion

    /// <summary>
    /// Code storage abstraction, where the code is loaded from and saved to
    /// the code template itself.
    /// </summary>
    public class Storage : Rhino.Runtime.Code.Storage.Storage
    {

      /// <summary>
      /// The template this storage reads from and writes to; changes through either side are
      /// visible to the other.
      /// </summary>
      protected Template m_template;

      /// <summary>
      /// The default Uri is built under RhinoCode.Base as storage/ followed by the lower-cased id.
      /// </summary>
      public Storage(Template template)
        : this(template, new Uri($"{RhinoCode.Base}storage/{template.Id.ToString().ToLower()}"))
      {
      }

      /// <summary>
      /// Stays MinValue until the first store, so a storage that was never saved reports
      /// DateTime.MinValue.
      /// </summary>
      protected DateTime m_lastWrite = DateTime.MinValue;

      public Storage(Template template, Uri uri)
        : base(uri)
      {
        if (template is null) throw new ArgumentNullException(nameof(template));
        // An empty id is rejected because the default Uri is derived from the id.
        if (template.Id == Guid.Empty) throw new Exception("Template does not have a unique id");

        m_template = template;

        // Falls back to the name from the Uri only when Title is null; an empty title is kept.
        Title = template.Title ?? Uri.GetName();
      }

      public override DateTime GetLastWrite()
      {
        return m_lastWrite;
      }

      protected LanguageSpec QueryLanguageSpec()
      {
        // Prefers the spec the registry derives from the template and keeps the current spec when
        // that fails.
        if (RhinoCode.Languages.TryQuerySpec(m_template, out var spec))
        {
          return spec;
        }
        return m_template.LanguageSpec;
      }

      protected void UpdateLanguageSpec()
      {
        m_template.LanguageSpec = QueryLanguageSpec();
      }

      protected override StorageData LoadData()
      {
        // Load the data from the template itself
        return m_template.Text is null
          ? StorageData.Empty
          : new StorageCharData(m_template.Text);
      }

      protected override void StoreData(StorageData data)
      {
        // Store the data in the template
        m_lastWrite = System.DateTime.UtcNow;
        // The UTC write time is recorded before the text is replaced.
        m_template.Text = StorageCharData.GetCharacters(data);
        // Changed text can change which language matches, so the spec is queried again after each
        // store.
        UpdateLanguageSpec();
      }

      protected override System.Threading.Tasks.Task<StorageData> LoadDataAsync()
      {
        // The data lives in memory, so the async forms run synchronously and return completed
        // tasks.
        return System.Threading.Tasks.Task.FromResult(LoadData());
      }

      protected override System.Threading.Tasks.Task StoreDataAsync(StorageData data)
      {
        StoreData(data);
        return System.Threading.Tasks.Task.CompletedTask;
      }
    }
  }
}
