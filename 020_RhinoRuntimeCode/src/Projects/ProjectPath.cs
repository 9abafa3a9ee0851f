/*
 * Abstract project library path that adds a Guid identity and read-only flags to LibraryPath. It
 * saves the id and the read-only flag after the base fields.
 */
using System;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Projects
{
  public abstract class ProjectPath : LibraryPath
  {
    public Guid Id { get; private set; }

    public bool IsReadOnly { get; private set; }
      
    public bool IsReadOnlyCollection { get; private set; }

    [DataConstructor]
    protected ProjectPath() { }

    /// <summary>
    /// Uses LanguageSpec.Any as the language.
    /// </summary>
    protected ProjectPath(
      Guid id,
      Uri uri,
      bool readOnly = false,
      bool readOnlyCollection = false
      ) : this(id, uri, LanguageSpec.Any, readOnly, readOnlyCollection)
    {
      
    }

    protected ProjectPath(
      Guid id,
      Uri uri,
      LanguageSpec spec,
      bool readOnly = false,
      bool readOnlyCollection = false
    ) : base(
      spec,
      uri
    )
    {
      Id = id;
      IsReadOnly = readOnly;
      IsReadOnlyCollection = readOnlyCollection;
    }

    /// <summary>
    /// IsReadOnlyCollection is neither read nor written, so after Read it keeps its prior value. A
    /// missing readOnly key also leaves IsReadOnly unchanged.
    /// </summary>
    public override void Read(IReader reader)
    {
      base.Read(reader);
      Id = reader.ReadGuid("id");
      
      if (reader.TryReadBoolean("readOnly", out var readOnly))
      {
        IsReadOnly = readOnly;
      }
    }

    public override void Write(IWriter writer)
    {
      base.Write(writer);
      writer.WriteGuid("id", Id);

      // Written only when true; on a new instance, the missing key reads back as false.
      if (IsReadOnly)
      {
        writer.WriteBoolean("readOnly", IsReadOnly);
      }
    }
  }
}
