// Stand-in for the view model of the host's section style manager: here its test helper that makes random styles.
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.DocObjects;

namespace Rhino.UI.DialogPanels
{
  public class SectionStyleManagerViewModel : ViewModel
  {
    /// <summary>Makes count section styles with random hatch patterns (of the active document), colours, scales and
    /// rotations, named "Random Style 01"...; with addToDocument they are added to the document's table.</summary>
    public static List<SectionStyle> GenerateRandomStyles(int count, bool addToDocument)
    {
      var doc = RhinoDoc.ActiveDoc;
      var random = new Random();
      var patterns = doc?.HatchPatterns.Where(p => !p.IsDeleted).ToArray() ?? new HatchPattern[0];
      var styles = new List<SectionStyle>();
      System.Drawing.Color RandomColor() => System.Drawing.Color.FromArgb(random.Next(256), random.Next(256), random.Next(256));
      for (int i = 0, n = 1; i < count; i++)
      {
        string name;
        do name = "Random Style " + (n++).ToString("00"); while (doc?.SectionStyles.FindName(name) != null);
        var style = new SectionStyle
        {
          Name = name,
          HatchIndex = patterns.Length == 0 ? -1 : patterns[random.Next(patterns.Length)].Index,
          HatchScale = 0.5 + random.NextDouble() * 2,
          HatchRotationRadians = random.NextDouble() * Math.PI,
          HatchPatternColor = RandomColor(),
          BoundaryColor = RandomColor(),
          BackgroundFillColor = RandomColor(),
          BackgroundFillMode = SectionBackgroundFillMode.SolidColor
        };
        if (addToDocument && doc != null) doc.SectionStyles.Add(style);
        styles.Add(style);
      }
      return styles;
    }
  }
}
