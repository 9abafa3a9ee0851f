// Stand-in for the host's platform services (sound and the like): the stand-in host has no sound
// device, so a sound played is only recorded.
namespace Rhino.UI.Runtime
{
  public class PlatformServiceProvider
  {
    public static PlatformServiceProvider Service { get; } = new PlatformServiceProvider();
    /// <summary>The last sound file asked for.</summary>
    public string LastSoundFile { get; private set; }
    public void PlaySoundFile(string fileName) { LastSoundFile = fileName; }
    /// <summary>The Eto window around a native window handle: the stand-in host has none (null, a dialog then has no owner).</summary>
    public Eto.Forms.Window GetEtoWindow(System.IntPtr handle) { return null; }
    /// <summary>The Eto control around a native control handle: the stand-in host has no native controls (null).</summary>
    public Eto.Forms.Control ToEtoControl(System.IntPtr handle) { return null; }
    /// <summary>The Document Properties window showing a page: the stand-in host shows pages in no window (null).</summary>
    public Eto.Forms.Window GetRhinoDocumentPropertiesWindow(Rhino.UI.OptionsDialogPage page) { return null; }
  }
}
