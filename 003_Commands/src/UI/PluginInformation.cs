/*
 * Wraps one Rhino plug-in as a bindable view model for a UI list, showing its name, type, icons,
 * commands, file types, organization and version. Most display properties are computed on each
 * read from the PlugInInfo in Info, so Info must be set before they are read. Update copies
 * another instance's fields, reads loaded state from the host, and then assigns Enabled. The
 * Enabled setter writes load protection back to the host, reloads Info and raises a change for the
 * checkmark icon.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Rhino.PlugIns;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.UI;

namespace Commands.UI;

public class PluginInformation : ViewModel
{
  public string Name { get; set; } = string.Empty;
  public PluginInformation()
  {
    m_check_image = Icons.TryGet(ResourceIds.CheckmarkPng, new Eto.Drawing.Size(16, 16));
  }

  private bool m_is_package_manager_plugin;
  public bool IsPackageManagerPlugin
  {
    get => m_is_package_manager_plugin;
    set
    {
      // PackageManagerText is only re-raised when SetProperty reports a real change, since the
      // text depends on this flag.
      if (SetProperty(value, ref m_is_package_manager_plugin))
        RaisePropertyChanged(nameof(PackageManagerText));
    }
  }

  /// <summary>
  /// Two spaces rather than an empty string when the flag is false.
  /// </summary>
  public string PackageManagerText => IsPackageManagerPlugin ? Localization.LocalizeString("Installed by Package Manager", 2200) : "  ";

  public List<string> Commands { get; set; }
  public List<string> CommandList
  {
    get
    {
      // Builds a new sorted copy on each read, so Info's own collection is left in its order.
      var list = Info.CommandNames.ToList();
      list.Sort();
      return list;
    }
  }

  private bool m_enabled;

  public bool Enabled
  {
    get => m_enabled;
    set
    {
      m_enabled = value;
      // Writes the value to the host's load protection for Id and then replaces Info with fresh
      // host data, so Id must be set before this runs.
      PlugIn.SetLoadProtection(Id, value);
      Info = PlugIn.GetPlugInInfo(Id);
      Info.IsLoadProtected(out bool loadProtected);

      _ = YesNoString(!loadProtected);
      // Only CheckIcon is announced, because it is derived from m_enabled.
      RaisePropertyChanged(nameof(CheckIcon));
    }
  }

  private static string YesNoString(bool value)
  {
    return value ? "Yes" : string.Empty;
  }

  public List<string> FileTypeDescriptionsList
  {
    get
    {
      var list = Info.FileTypeDescriptions.ToList();
      list.Sort();
      return list;
    }
  }

  private PlugInLoadTime LoadTime { get; set; }

  public Eto.Drawing.Image IconImage2X
  {
    get
    {
      // the plugin info will compute an icon that it likes the best. We just need to scale to fit.
      var result = RhinoEtoApp.MainWindow?.LogicalPixelSize;
      float logicalPixels = result ?? 1;
      // With a logical pixel size of 1.5 this gives 48. A size of 2.5 gives 80, which is capped to
      // 64. With no main window the size is 1, giving 32.
      int ideal_size = (int)Math.Round(32f * logicalPixels);
      if (ideal_size > 64)
        ideal_size = 64;
      var pic = Info.Icon(new System.Drawing.Size(ideal_size, ideal_size));
      Eto.Drawing.Icon icon;
      if (pic != null)
      {
        var bmp = pic.ToEto();
        icon = new Eto.Drawing.Icon(logicalPixels, bmp);
      }
      else
      {
        // Falls back to a generic icon for the plug-in type when Info yields no picture.
        icon = PluginTypeIcon2X(Type);
      }
      // TryGet may give no icon, so an empty icon is returned instead of null.
      return icon ?? new Eto.Drawing.Icon();
    }
  }

  public Eto.Drawing.Image IconTypeImage { get; set; }

  public Eto.Drawing.Image IconImage { get; set; }

  public Guid Id { get; set; }

  public PlugInInfo Info { get; set; }

  public bool Loaded { get; set; }

  public string LoadedString { get; set; }

  private readonly Eto.Drawing.Icon m_check_image = null;
  /// <summary>
  /// Null hides the checkmark for disabled rows.
  /// </summary>
  public Eto.Drawing.Image CheckIcon => m_enabled ? m_check_image : null;

  public string Organization
  {
    get
    {
      // Doubling each ampersand makes it display literally instead of being taken as a mnemonic
      // marker.
      var org = Info.Organization?.Replace("&", "&&");
      return org ?? string.Empty;
    }
  }

  public PlugInType Type { get; set; }

  public string Version
  {
    get
    {
      return Localization.LocalizeString("Version: ", 1349) + Info.Version;
    }
  }

  private Eto.Drawing.Icon PluginTypeIcon2X(PlugInType pluginType)
  {
    var assem = GetType().Assembly;
    Eto.Drawing.Icon icon;
    var size = new Eto.Drawing.Size(32, 32);
    switch (pluginType)
    {
      case PlugInType.Render:
        icon = Icons.TryGet(ResourceIds.PluginRenderSvg, size);
        break;
      case PlugInType.FileImport:
        icon = Icons.TryGet(ResourceIds.PluginImportSvg, size);
        break;
      case PlugInType.FileExport:
        icon = Icons.TryGet(ResourceIds.PluginExportSvg, size);
        break;
      case PlugInType.DisplayPipeline:
        icon = Icons.TryGet(ResourceIds.PluginDisplayPipelineSvg, size);
        break;
      case PlugInType.DisplayEngine:
        icon = Icons.TryGet(ResourceIds.PluginDisplayEnginePng, size);
        break;
      case PlugInType.Digitizer:
        icon = Icons.TryGet(ResourceIds.PluginDigitizeSvg, size);
        break;
      default:
        // Any type not listed above, utility included, gets the utility icon.
        icon = Icons.TryGet(ResourceIds.PluginUtilitySvg, size);
        break;
    }

    return icon;
  }

  public void Update(PluginInformation update)
  {
    PlugIn.PlugInExists(Id, out var loaded, out var failedLoad);
    PlugIn.GetLoadProtection(Id, out var loadProtected);
    Name = update.Name;
    Type = update.Type;
    Info = update.Info;
    Loaded = loaded;
    LoadedString = YesNoString(loaded);
    var loadPluginString = YesNoString(!loadProtected);
    IconImage = update.IconImage;
    LoadTime = update.LoadTime;
    Id = update.Id;
    Commands = update.Commands;
    // Assigned last, because its setter overwrites Info with the host's copy and uses Id.
    Enabled = !failedLoad;
  }
}
