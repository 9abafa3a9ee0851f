/*
 * Acts as the host-facing plug-in class that gets the Grasshopper assemblies loaded and then hands
 * lifecycle work to GH_PluginUtil. The constructor subscribes AssemblyResolve handlers for
 * Grasshopper, GH_IO and GH_Util, and for RhinoCommon only on some SDK service releases. When the
 * runtime cannot find one of those assemblies, the matching handler loads it from the plug-in's
 * own folder, or failing that from the first copy found in any subfolder. Each handler removes
 * itself once it has produced an assembly. OnLoad reports GrasshopperLoad's outcome to the host,
 * and OnShutdown saves settings before unloading.
 */
using System;
using System.Linq;

using RMA.Rhino;

using System.Reflection;
using System.Diagnostics;
using System.IO;

using System.Windows.Forms;

[assembly: System.Runtime.InteropServices.Guid("B45A29B1-4343-4035-989E-044E8580D9CF")]

namespace GrasshopperPlugin
{
  public class GrasshopperPlugin : Rhino.PlugIns.PlugIn
  {
    public GrasshopperPlugin()
      : base()
    {
      // The constructor itself names no Grasshopper type, so these handlers are in place before
      // any method that uses those assemblies is compiled and triggers a failed lookup.
      AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveGrasshopper);
      AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveGH_IO);
      AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveGH_Util);

      int sdk_release = RhUtil.RhinoApp().SdkServiceRelease();
      // Only the last digit of the service release is tested: for example, 23 gives 3 and
      // registers the RhinoCommon handler, while 27 gives 7 and skips it.
      if ((sdk_release % 10) < 5)
        AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ResolveRhinoCommon);
    }

    private System.Reflection.Assembly ResolveRhinoCommon(object sender, ResolveEventArgs e)
    {
      // Satellite resource requests return null so that the runtime's own culture fallback handles
      // them.
      if (e.Name.Contains(".resources,"))
        return null;
      // The name match is a case-insensitive prefix test on the full display name, for example
      // "RhinoCommon, Version=…".
      if (!e.Name.StartsWith("RhinoCommon", StringComparison.OrdinalIgnoreCase))
        return null;

      try
      {
        string entryDir = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
        // RhinoCommon is expected in the rh_common subfolder, unlike the other assemblies, which
        // are expected directly beside this plug-in.
        string resolveFolder = Path.Combine(entryDir, "rh_common");
        string resolveAs = Path.Combine(resolveFolder, "RhinoCommon.dll");
        if (!File.Exists(resolveAs))
        {
          // Unpack build layout
          string[] files = Directory.GetFiles(entryDir, "RhinoCommon.dll", SearchOption.AllDirectories);
          if (files != null && files.Length > 0)
            resolveAs = files[0];

          // If the recursive search found nothing, resolveAs still names the missing file, so no
          // message appears here and LoadFrom throws into the catch below.
          if (File.Exists(resolveAs))
          {
            MessageBox.Show("RhinoCommon.dll could not be found in the expected location.\n" +
                            "However, I did manage to find another one here:\n" + resolveAs + "\n\n" +
                            "We'll be using this one instead.",
                            "Grasshopper loading snag",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information);
          }
        }

        System.Reflection.Assembly loadTarget = System.Reflection.Assembly.LoadFrom(resolveAs);
        // Removing a new delegate works because delegate equality compares target and method, so
        // the handler stops firing after its first success.
        if (loadTarget != null)
          AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(ResolveRhinoCommon);
        
        return loadTarget;
      }
      catch (Exception ex)
      {
        // The error is printed to the command line and shown in a dialog, and null is then
        // returned, which lets the original load failure surface.
        RhUtil.RhinoApp().Print(ex.Message + "\n");
        MessageBox.Show("RhinoCommon.dll could not be found in the expected location.\n" +
                        "Grasshopper will not be able to run. We're terribly sorry\n" +
                        "for the inconvenience.",
                        "Grasshopper loading failure",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error);
      }
      return null;
    }

    private System.Reflection.Assembly ResolveGrasshopper(object sender, ResolveEventArgs e)
    {
      // Each of these wrappers adds self-removal on success, which the shared ResolveGeneric does
      // not do itself.
      System.Reflection.Assembly ass = ResolveGeneric(sender, e, "Grasshopper");
      if (ass != null)
        AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(ResolveGrasshopper);
      return ass;
    }
    private System.Reflection.Assembly ResolveGH_IO(object sender, ResolveEventArgs e)
    {
      System.Reflection.Assembly ass = ResolveGeneric(sender, e, "GH_IO");
      if (ass != null)
        AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(ResolveGH_IO);
      return ass;
    }
    private System.Reflection.Assembly ResolveGH_Util(object sender, ResolveEventArgs e)
    {
      System.Reflection.Assembly ass = ResolveGeneric(sender, e, "GH_Util");
      if (ass != null)
        AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(ResolveGH_Util);
      return ass;
    }

    /// <summary>
    /// ResolveGeneric works like ResolveRhinoCommon but looks beside the plug-in. For example, a
    /// request named "GH_IO, Version=…" with generic_target "GH_IO" first tries entryDir\GH_IO.dll,
    /// then the first GH_IO.dll found under any subfolder. Requests whose names do not start with
    /// generic_target return null untouched.
    /// </summary>
    private System.Reflection.Assembly ResolveGeneric(object sender, ResolveEventArgs e, string generic_target)
    {
      if (e.Name.Contains(".resources,"))
        return null;
      if (e.Name.StartsWith(generic_target, StringComparison.OrdinalIgnoreCase))
      {
        try
        {
          string entryDir = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);
          string resolveAs = Path.Combine(entryDir, generic_target + ".dll");
          if (!File.Exists(resolveAs))
          {
            // Unpack build layout
            string[] files = Directory.GetFiles(entryDir, generic_target + ".dll", SearchOption.AllDirectories);
            if (files != null && files.Length > 0)
              resolveAs = files[0];

            if (File.Exists(resolveAs))
            {
              MessageBox.Show(generic_target + ".dll could not be found in the expected location.\n" +
                              "However, I did manage to find another one here:\n" + resolveAs + "\n\n" +
                              "We'll be using this one instead.",
                              "Grasshopper loading snag",
                              MessageBoxButtons.OK,
                              MessageBoxIcon.Information);
            }
          }
          return System.Reflection.Assembly.LoadFrom(resolveAs);
        }
        catch (Exception ex)
        {
          RhUtil.RhinoApp().Print(ex.Message + "\n");
          MessageBox.Show(generic_target + ".dll could not be found in the expected location.\n" +
                          "Grasshopper will not be able to run. We're terribly sorry\n" +
                          "for the inconvenience.",
                          "Grasshopper loading failure",
                          MessageBoxButtons.OK,
                          MessageBoxIcon.Error);
        }
      }
      return null;
    }

    public string PlugInName()
    {
      return "Grasshopper";
    }

    public Guid PlugInID()
    {
      return new Guid("{B45A29B1-4343-4035-989E-044E8580D9CF}");
    }

    public string PlugInVersion()
    {
      // Reading this property needs the Grasshopper assembly, so it relies on the resolver above
      // when that assembly is not found by normal probing.
      return Grasshopper.Versioning.VersionString;
    }

    public override Rhino.PlugIns.PlugInLoadTime LoadTime
    {
      // WhenNeeded defers loading until something such as one of the commands requires the
      // plug-in, so the resolvers and OnLoad run only then.
      get { return Rhino.PlugIns.PlugInLoadTime.WhenNeeded; }
    }

    public bool AddToPlugInHelpMenu()
    {
      return true;
    }

    public bool OnDisplayPlugInHelp(IWin32Window hWnd)
    {
      try
      {
        // Opens the help page with the system's default handler, and any exception is printed
        // instead of thrown, giving a false result.
        Process.Start("http://www.plugin-vendor.example/");
        return true;
      }
      catch (System.Exception ex)
      {
        RhUtil.RhinoApp().Print(ex.Message + "\n");
        return false;
      }
    }

    public override object GetPlugInObject()
    {
      // Every call builds a new scripting interface object, so callers do not share one instance.
      return new Grasshopper.Plugin.GH_RhinoScriptInterface();
    }

    protected override Rhino.PlugIns.LoadReturnCode OnLoad(ref string errorMessage)
    {
      // LoadGrasshopper fills errorMessage through the ref parameter, and on failure ErrorNoDialog
      // asks the host to report the failure without its own dialog.
      if (Grasshopper.Plugin.GH_PluginUtil.LoadGrasshopper(ref errorMessage))
        return Rhino.PlugIns.LoadReturnCode.Success;
      else
        return Rhino.PlugIns.LoadReturnCode.ErrorNoDialog;
    }

    protected override void OnShutdown()
    {
      // Add-on settings are saved first, then the add-on unloads.
      Grasshopper.Plugin.GH_PluginUtil.SaveSettings();
      Grasshopper.Plugin.GH_PluginUtil.UnloadGrasshopper();
    }
  }
}
