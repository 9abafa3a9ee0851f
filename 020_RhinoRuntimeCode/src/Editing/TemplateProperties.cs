/*
 * Abstract template description implementing ICode, with properties that only subclasses set and
 * with Read and Write left to them. Ordering goes by Title and equality by Id. ToString shows the
 * quoted title, or the quoted Id when there is no title, followed by the Uri when one is set.
 */
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;
using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Editing
{
  public abstract class TemplateProperties : ICode
  {
    #region ICode impl
    public LanguageSpec LanguageSpec { get; protected set; }
    public Guid Id { get; protected set; }
    public string Title { get; protected set; }
    public string Description { get; protected set; }
    public string Text { get; protected set; }
    public Uri Uri { get; protected set; }
    public string EnvironId { get; protected set; }
    public IEnumerable<Param> Inputs { get; protected set; }
    public IEnumerable<Param> Outputs { get; protected set; }

    #region signature
    /// <summary>
    /// Evaluated on every read rather than stored, so it reflects the properties as they are at
    /// that moment.
    /// </summary>
    public string Signature => this.ComputeSignature();
    #endregion signature

    /// <summary>
    /// A null other sorts first. An empty Title makes this sort before any titled other.
    /// </summary>
    public virtual int CompareTo(ICode other)
    {
      if (other == null) { return 1; }
      if (string.IsNullOrEmpty(Title)) { return string.IsNullOrEmpty(other.Title) ? 0 : -1; }

      // Titled items compare with string.CompareTo, which is culture-sensitive; an untitled other
      // gives a positive result here because any non-empty string sorts after an empty or null
      // one.
      return Title.CompareTo(other.Title);
    }
    public virtual bool Equals(ICode other)
    {
      if (object.ReferenceEquals(other, null)) { return false; }
      // Only Id counts, so two objects with the same Id but different titles or text are equal.
      return Id == other.Id;
    }
    public override bool Equals(object obj)
    {
      if (obj == null) { return false; }
      if (object.ReferenceEquals(this, obj)) return true;

      return Equals(obj as ICode);
    }
    public override int GetHashCode()
    {
      return LanguageSpec.GetHashCode();
    }
    public override string ToString()
    {
      // Example: Title "Hello" with a Uri set gives "Hello" followed by @ and the Uri; an empty
      // Title with no Uri gives the Id in quotes.
      var id = string.IsNullOrEmpty(Title) ? Id.ToString() : Title;
      if (Uri == null) { return $"\"{id}\""; }
      return $"\"{id}\" @ {Uri}";
    }
    #endregion ICode impl

    public abstract void Read(IReader reader);
    public abstract void Write(IWriter writer);
  }
}
