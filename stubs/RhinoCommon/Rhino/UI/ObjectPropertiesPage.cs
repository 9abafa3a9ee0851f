// Stand-in for the host's Properties panel pages of a plug-in.
using System;

namespace Rhino.UI
{
  public abstract class ObjectPropertiesPage
  {
    protected ObjectPropertiesPage() { }
    public abstract string EnglishPageTitle { get; }
    public virtual string LocalPageTitle => EnglishPageTitle;
    public abstract object PageControl { get; }
    public virtual string PageIconEmbeddedResourceString => null;
    public virtual System.Drawing.Icon PageIcon(System.Drawing.Size sizeInPixels) { return null; }
    public virtual PropertyPageType PageType => PropertyPageType.Custom;
    public virtual int Index => -1;
    public virtual DocObjects.ObjectType SupportedTypes => DocObjects.ObjectType.AnyObject;
    public virtual bool SupportsSubObjects => false;
    public virtual bool ShouldDisplay(ObjectPropertiesPageEventArgs e) { return true; }
    public virtual void UpdatePage(ObjectPropertiesPageEventArgs e) { }
    public virtual bool OnActivate(bool active) { return true; }
    public virtual Commands.Result RunScript(ObjectPropertiesPageEventArgs e) { return Commands.Result.Cancel; }
    public virtual void OnHelp() { }
    /// <summary>Runs the callback with the current selection as event data.</summary>
    public void ModifyPage(Action<ObjectPropertiesPageEventArgs> callbackAction)
    {
      callbackAction?.Invoke(new ObjectPropertiesPageEventArgs(this, RhinoDoc.ActiveDoc));
    }
  }
}
