// Stand-in for the CAD host's print-to-file choices of one page.
using System.Collections.Generic;
using System.IO;

namespace Rhino.UI.Forms.ViewModels
{
  public class PrintFileOptions
  {
    public Display.ViewCaptureSettings Vcs { get; set; }
    public string PageName { get; set; }
    public bool EnableMultiFileSaving { get; set; }

    /// <summary>One file name per page, in order: the prefix, then the page name (or number).</summary>
    public static string[] ComposeFileNames(IList<PrintFileOptions> options, string prefix, string extension)
    {
      var names = new List<string>();
      var used = new HashSet<string>(System.StringComparer.OrdinalIgnoreCase);
      for (int i = 0; i < options.Count; i++)
      {
        var page = options[i].PageName;
        if (string.IsNullOrWhiteSpace(page)) page = (i + 1).ToString(System.Globalization.CultureInfo.InvariantCulture);
        foreach (var c in Path.GetInvalidFileNameChars()) page = page.Replace(c, '_');
        var name = prefix + "_" + page + extension;
        for (int n = 2; !used.Add(name); n++) name = prefix + "_" + page + "_" + n + extension;
        names.Add(name);
      }
      return names.ToArray();
    }
  }
}
