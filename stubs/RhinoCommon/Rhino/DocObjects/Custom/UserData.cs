// Stand-in for the host's custom user data attached to geometry or attributes.
using System;

namespace Rhino.DocObjects.Custom
{
  public abstract class UserData : IDisposable
  {
    protected UserData() { }
    public virtual string Description => GetType().Name;
    public virtual bool ShouldWrite => false;
    public Geometry.Transform Transform { get; set; } = Geometry.Transform.Identity;
    protected virtual void OnDuplicate(UserData source) { }
    protected virtual void OnTransform(Geometry.Transform transform) { Transform = transform * Transform; }
    protected virtual bool Write(FileIO.BinaryArchiveWriter archive) { return true; }
    protected virtual bool Read(FileIO.BinaryArchiveReader archive) { return true; }
    /// <summary>A copy of the data, as the host makes when it copies the owner.</summary>
    internal UserData Copy()
    {
      var copy = (UserData)Activator.CreateInstance(GetType(), true);
      copy.OnDuplicate(this);
      return copy;
    }
    internal bool WriteTo(FileIO.BinaryArchiveWriter archive) { return Write(archive); }
    internal bool ReadFrom(FileIO.BinaryArchiveReader archive) { return Read(archive); }
    public void Dispose() { }
  }
}
