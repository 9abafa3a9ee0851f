// Stand-in for the older host API's plug-in vendor details.
namespace RMA.Rhino
{
  public abstract class MRhinoPlugInAttributes
  {
    public virtual string Organization() { return string.Empty; }
    public virtual string Address() { return string.Empty; }
    public virtual string Country() { return string.Empty; }
    public virtual string Email() { return string.Empty; }
    public virtual string Phone() { return string.Empty; }
    public virtual string Fax() { return string.Empty; }
    public virtual string Website() { return string.Empty; }
    public virtual string UpdateURL() { return string.Empty; }
  }
}
