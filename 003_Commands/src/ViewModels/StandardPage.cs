/*
 * Describes one sheet size by name, width, height and units. Instances can only be built through
 * two static factories: one for a fixed list of PDF sizes and one for a named printer's paper
 * forms. Both factories return a new list whose first entry is a zero-sized "Custom" page, and the
 * view model depends on that position.
 */
using Rhino;
using Rhino.UI;
using Rhino.Runtime;
using System.Collections.Generic;

namespace Commands.ViewModels
{
  /// <summary>
  /// Immutable: all properties are get-only and set once in the private constructor.
  /// </summary>
  internal class StandardPage
  {
    public string Name { get; }
    public double Width { get; }
    public double Height { get; }
    public UnitSystem UnitSystem { get; }

    private StandardPage(string name, double width, double height, UnitSystem us)
    {
      Name = name;
      Width = width;
      Height = height;
      UnitSystem = us;
    }

    /// <summary>
    /// Widths are the shorter side, so each size is listed in portrait orientation. Index 0 is the
    /// zero-sized Custom entry.
    /// </summary>
    public static List<StandardPage> GetRhinoPDFPageSizes()
    {
      return new List<StandardPage>
      {
        new StandardPage(Localization.LocalizeString("Custom", 1613), 0, 0, UnitSystem.Millimeters),
        new StandardPage(Localization.LocalizeString("A0 (841mm x 1189mm)", 1597), 841, 1189, UnitSystem.Millimeters),
        new StandardPage(Localization.LocalizeString("A1 (594mm x 841mm)", 1598), 594, 841, UnitSystem.Millimeters),
        new StandardPage(Localization.LocalizeString("A2 (420mm x 594mm)", 1599), 420, 594, UnitSystem.Millimeters),
        new StandardPage(Localization.LocalizeString("A3 (297mm x 420mm)", 1600), 297, 420, UnitSystem.Millimeters),
        new StandardPage(Localization.LocalizeString("A4 (210mm x 297mm)", 1601), 210, 297, UnitSystem.Millimeters),
        new StandardPage(Localization.LocalizeString("A5 (148mm x 210mm)", 1602), 148, 210, UnitSystem.Millimeters),
        new StandardPage(Localization.LocalizeString("Legal (8.5\" x 14\")", 1603), 8.5, 14, UnitSystem.Inches),
        new StandardPage(Localization.LocalizeString("Letter (8.5\" x 11\")", 1604), 8.5, 11, UnitSystem.Inches),
        new StandardPage(Localization.LocalizeString("Tabloid (11\" x 17\")", 1605), 11, 17, UnitSystem.Inches),
        new StandardPage(Localization.LocalizeString("Arch A (9\" x 12\")", 1606), 9, 12, UnitSystem.Inches),
        new StandardPage(Localization.LocalizeString("Arch B (12\" x 18\")", 1607), 12, 18, UnitSystem.Inches),
        new StandardPage(Localization.LocalizeString("Arch C (18\" x 24\")", 1608), 18, 24, UnitSystem.Inches),
        new StandardPage(Localization.LocalizeString("Arch D (24\" x 36\")", 1609), 24, 36, UnitSystem.Inches),
        new StandardPage(Localization.LocalizeString("Arch E (36\" x 48\")", 1610), 36, 48, UnitSystem.Inches),
        new StandardPage(Localization.LocalizeString("Arch E1 (30\" x 42\")", 1611), 30, 42, UnitSystem.Inches)
      };
    }

    public static List<StandardPage> GetFromPrinterNamed(string printerName)
    {
      List<StandardPage> rc = new List<StandardPage>();
      // Placed first so index 0 means Custom here as well.
      StandardPage custom = new StandardPage(Localization.LocalizeString("Custom", 1613), 0, 0, UnitSystem.Millimeters);
      rc.Add(custom);
      string[] names = HostUtils.GetPrinterFormNames(printerName);
      foreach (string name in names)
      {
        double width;
        double height;
        // A form whose size the host cannot report is skipped. Accepted forms are stored as
        // millimetres.
        if (HostUtils.GetPrinterFormSize(printerName, name, out width, out height))
          rc.Add(new StandardPage(name, width, height, UnitSystem.Millimeters));
      }

      return rc;
    }
  }

}
