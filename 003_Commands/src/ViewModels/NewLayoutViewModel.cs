/*
 * Backs a dialog for creating new layout pages, holding the page settings it edits and raising
 * change notifications through the base class's SetProperty and RaisePropertyChanged. Picking a
 * printer rebuilds the sheet-size list and reselects the sheet with the same physical size.
 * Picking a sheet writes its dimensions into Width and Height. Editing Width or Height selects the
 * sheet that matches, or index 0 (Custom) when none does. The shared m_is_updating flag stops
 * these two directions from triggering each other. Changing units rescales width, height and
 * detail spacing.
 */
using System;
using Rhino;
using Rhino.UI;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime;

namespace Commands.ViewModels
{
  internal class NewLayoutViewModel : ViewModel
  {
    private string _name;
    /// <summary>
    /// Index into DetailLayout; entry 4 is the third angle projection layout.
    /// </summary>
    private int _selectedDetailIndex = 4;
    private string _selectedPrinterName;
    private int _selectedPrinterIndex = 0;
    private int _selectedSizeIndex;
    private bool _portrait = true;
    private double _width = 800.0;
    private double _height = 600.0;

    /// <summary>
    /// Sheet sizes for the current printer. Index 0 is always the zero-sized "Custom" entry,
    /// because both StandardPage factories put it first.
    /// </summary>
    private StandardPage[] _allPages = StandardPage.GetRhinoPDFPageSizes().ToArray();
    /// <summary>
    /// Set while a sheet selection and the width and height are being synchronised, so that a write
    /// made inside that sync returns without starting the reverse sync.
    /// </summary>
    private bool m_is_updating = false;

    public List<string> DetailLayout { get; } = new List<string>
    {
      Localization.LocalizeString("0 - None", 2351),
      Localization.LocalizeString("1 - Top", 2413),
      Localization.LocalizeString("2 - Top, Front", 2414),
      Localization.LocalizeString("3 - Top, Front, Right", 2415),
      Localization.LocalizeString("4 - Third Angle Projection", 2416),
      Localization.LocalizeString("4 - First Angle Projection", 2417)
    };

    public List<string> UnitSelectionList { get; } = new List<string>
    {
      Localization.LocalizeString("inches", 1709),
      Localization.LocalizeString("centimeters", 1710),
      Localization.LocalizeString("millimeters", 1711)
    };

    public NewLayoutViewModel(int currentPageCount)
    {
      // With three existing pages this gives "Page 4".
      _name = Localization.LocalizeString("Page ", 1612) + (currentPageCount + 1);
      // Index 8 in the PDF list is Letter, and the default units are inches, so Width and Height
      // become 8.5 and 11. Because the flag is set during this, the Width and Height setters
      // return early and the maximum detail spacing stays 0.
      SelectedSizeIndex = 8;
      PageSizeNames = StandardPage.GetRhinoPDFPageSizes().Select(c => c.Name).ToArray();
    }

    public string Name
    {
      get { return _name; }
      set { SetProperty(value, ref _name); }
    }

    /// <summary>
    /// Builds a new list on each read: "None" first, then the system printers, then "Rhino PDF"
    /// last. Code elsewhere in this class relies on index 0 and the last index being the two
    /// non-hardware choices.
    /// </summary>
    public List<string> Printers
    {
      get
      {
        string[] names = HostUtils.GetPrinterNames();
        List<string> printers = new List<string>(names.Length+1) {Localization.LocalizeString("None", 2487)};
        foreach (string name in names)
          printers.Add(name);
        printers.Add(Localization.LocalizeString("Rhino PDF", 2527));
        return printers;
      }
    }

#region PublicProperties

    private int _layoutCopies = 1;
    public static int MaxCopies = 100;
    public int Copies
    {
      get { return _layoutCopies; }
      set
      {
        // Out-of-range input is pulled into 1..MaxCopies rather than rejected, so 0 becomes 1 and
        // 500 becomes 100.
        int newValue = RhinoMath.Clamp(value, 1, MaxCopies);
        SetProperty(newValue, ref _layoutCopies);
      }
    }

    private double _detailSpacing = 0;
    private double m_maxDetailSpacing = 0;

    public double DetailSpacing
    {
      get { return _detailSpacing; }
      set
      {
        var maxSpacing = m_maxDetailSpacing;
        // Clamping uses the stored maximum. Until UpdateMaxDetailScaling has run, that maximum is
        // 0, so every spacing becomes 0.
        var newValue = RhinoMath.Clamp(value, 0.0, maxSpacing);
        SetProperty(newValue, ref _detailSpacing);
      }
    }

    public double MaxDetailSpacing => m_maxDetailSpacing;

    public void UpdateMaxDetailScaling()
    {
      // A quarter of the shorter side; for an 8.5 x 11 sheet the maximum is 2.125.
      m_maxDetailSpacing = Math.Min(Width, Height) * .25;
      RaisePropertyChanged(nameof(MaxDetailSpacing));
    }

    public string SelectedPrinterName
    {
      get { return _selectedPrinterName; }
      set
      {
        string oldValue = _selectedPrinterName;
        if (value != oldValue)
        {
          List<string> list = Printers;
          int count = list.Count;
          bool found = false;
          // Matches by exact string, and the first match wins if names repeat.
          for (int i = 0; i < count && !found; i++)
          {
            if (list[i] == value)
            {
              found = true;
              _selectedPrinterName = list[i];
              // When this setter is reached from SelectedPrinterIndex, the re-entry flag makes
              // this assignment return at once, so only the name changes.
              SelectedPrinterIndex = i;
            }
          }

          // An unknown name keeps the current printer. Only an empty current name falls back to
          // entry 0.
          if (!found)
          {
            if (string.IsNullOrEmpty(_selectedPrinterName))
            {
              _selectedPrinterName = list[0];
              SelectedPrinterIndex = 0;
            }
          }
        }
      }
    }

    private bool _bInSelectedPrinterIndex = false;
    public int SelectedPrinterIndex
    {
      get { return _selectedPrinterIndex; }
      set
      {
        if (_bInSelectedPrinterIndex) // Prevent re-entry when changing combo box values
          return;

        // Values outside the printer list, or equal to the current index, are ignored.
        if (_selectedPrinterIndex != value && 0 <= value && Printers.Count > value)
        {
          RaisePropertyChanged(nameof(SelectedPrinterIndex));
          SetProperty(value, ref _selectedPrinterIndex);
          // Set before the name assignment below, because that assignment calls back into this
          // setter.
          _bInSelectedPrinterIndex = true;
          // Now that we've set the combo box back to the previous value, we can safely
          // change the associated printer name. This will prevent the crash contained
          // in RH-67861
          SelectedPrinterName = Printers[_selectedPrinterIndex];
          // Must run after the name is updated, since for a hardware printer the new sheet list is
          // fetched by that name.
          CreatePageSizesFromSelectedPrinter();
          _bInSelectedPrinterIndex = false;
        }
      }
    }

    public int SelectedDetailIndex
    {
      get { return _selectedDetailIndex; }
      set
      {
        // An out-of-range value is not stored. The property is re-announced so a bound control
        // returns to the stored index.
        if (value < 0 || value >= DetailLayout.Count)
          RaisePropertyChanged(nameof(SelectedDetailIndex));
        else
          SetProperty(value, ref _selectedDetailIndex);
        RaisePropertyChanged(nameof(SpacingEnabled));
      }
    }

    public bool SpacingEnabled
    {
      get
      {
        // Spacing only matters for the layouts with two or more details, which are indices 2 and
        // above.
        return (SelectedDetailIndex >= 2);
      }
    }

    private string[] m_page_size_names;
    /// <summary>True when the PDF printer, the last entry of Printers, is selected.</summary>
    public bool IsRhinoPdf => SelectedPrinterIndex == Printers.Count - 1;

    /// <summary>
    /// Lets the host edit its collection of custom PDF sheet sizes, then reads the sizes again.
    /// </summary>
    public void OpenManageCustomSheetSizes()
    {
      HostUtils.ExecuteNamedCallback("ManageCustomSheetSizes", new NamedParametersEventArgs());
      CreatePageSizesFromSelectedPrinter();
    }

    public string[] PageSizeNames
    {
      get => m_page_size_names;
      set => SetProperty(value, ref m_page_size_names);
    }

    private void CreatePageSizesFromSelectedPrinter()
    {
      // get the current standard page which we'll try to find a size match from the new page sizes
      StandardPage currentSelectedPageType = _allPages[_selectedSizeIndex];
      // Index 0 ("None") and the last index ("Rhino PDF") both use the built-in PDF sizes.
      if (SelectedPrinterIndex == 0 || SelectedPrinterIndex == Printers.Count-1)
      {
        _allPages = StandardPage.GetRhinoPDFPageSizes().ToArray();
      }
      else
      {
        _allPages = StandardPage.GetFromPrinterNamed(SelectedPrinterName).ToArray();
      }

      PageSizeNames = _allPages.Select(c => c.Name).ToArray();
      // Writes the field rather than the property, so the current Width and Height are not
      // overwritten by the new list's sheet.
      _selectedSizeIndex = FindMatchingPageIndex(currentSelectedPageType, _allPages);
      RaisePropertyChanged(nameof(SelectedSizeIndex));
    }

    public List<StandardPage> GetStartUpPrintersPages(string printerName)
    {
      List<StandardPage> pages = StandardPage.GetFromPrinterNamed(printerName);
      // GetFromPrinterNamed always adds a zero-width Custom entry, so a printer that reports no
      // forms returns exactly one such entry and falls back to the PDF sizes.
      if (pages == null || (pages.Count == 1 && pages.FirstOrDefault()?.Width == 0.0))
        pages = StandardPage.GetRhinoPDFPageSizes();
      return pages;
    }

    private int FindMatchingPageIndex(StandardPage previousPage, StandardPage[] newPages)
    {
      double currentWidth;
      double currentHeight;

      // A zero-sized previous page means Custom, so the user's Width and Height are matched
      // instead.
      if (Math.Abs(previousPage.Width) < 0.1 && Math.Abs(previousPage.Height) < 0.1)
      {
        currentWidth = Width * RhinoMath.UnitScale(UnitSystem, UnitSystem.Millimeters);
        currentHeight = Height * RhinoMath.UnitScale(UnitSystem, UnitSystem.Millimeters);
      }
      else
      {
        currentWidth = previousPage.Width * RhinoMath.UnitScale(previousPage.UnitSystem, UnitSystem.Millimeters);
        currentHeight = previousPage.Height * RhinoMath.UnitScale(previousPage.UnitSystem, UnitSystem.Millimeters);
      }
      for (int i = 0; i < newPages.Length; i++)
      {
        StandardPage page = newPages[i];
        double mmWidth = page.Width * RhinoMath.UnitScale(page.UnitSystem, UnitSystem.Millimeters);
        double mmHeight = page.Height * RhinoMath.UnitScale(page.UnitSystem, UnitSystem.Millimeters);
        // Both sides are compared in millimetres with a 0.1 mm tolerance. Letter (8.5 x 11 in)
        // becomes 215.9 x 279.4 mm and matches a printer form of that size.
        bool widthsMatch = Math.Abs(currentWidth - mmWidth) < 0.1 && Math.Abs(currentHeight - mmHeight) < 0.1;
        // The rotated comparison lets a landscape form match a portrait sheet.
        bool widthAndHeightMatch = Math.Abs(currentWidth - mmHeight) < 0.1 && Math.Abs(currentHeight - mmWidth) < 0.1;
        if (widthsMatch || widthAndHeightMatch)
        {
          // setting SelectedSizeIndex will cause an update on width/height. Make sure
          // we don't do that here
          return i;
        }
      }
      // No match selects Custom.
      return 0;
    }

    private StandardPage GetActiveStandardPage()
    {
      // Custom (index 0) counts as no standard page, so Width and Height stay as the user typed
      // them.
      if (SelectedSizeIndex <= 0)
        return null;
      return _allPages.ElementAtOrDefault(_selectedSizeIndex);
    }

    public int SelectedSizeIndex
    {
      get { return _selectedSizeIndex; }
      set
      {
        if (!SetProperty(value, ref _selectedSizeIndex))
          return;

        if (m_is_updating) return;
        try
        {
          m_is_updating = true;
          StandardPage current = GetActiveStandardPage();
          if (null != current)
          {
            // Sheet dimensions are stored portrait-first and are swapped here for landscape. For
            // example, A4 in landscape with millimetre units gives Width 297 and Height 210.
            double scale = RhinoMath.UnitScale(current.UnitSystem, UnitSystem);
            Width = _portrait ? current.Width * scale : current.Height * scale;
            Height = _portrait ? current.Height * scale : current.Width * scale;
          }
        }
        finally
        {
          m_is_updating = false;
        }
      }
    }

    public bool Portrait
    {
      get { return _portrait; }
      set
      {
        if (false == SetProperty(value, ref _portrait))
          return;

        StandardPage current = GetActiveStandardPage();
        if (null == current)
        {
          // For Custom, the current values are swapped only when they disagree with the new
          // orientation.
          if ((_portrait && Height < Width) || (false == _portrait && Height > Width))
          {
            double d = Height;
            double w = Width;
            Width = d;
            Height = w;
          }
        }
        else
        {
          double scale = RhinoMath.UnitScale(current.UnitSystem, UnitSystem);
          // For a standard sheet, the dimensions are reloaded from the sheet rather than swapped.
          // Each Width and Height write also reruns the sheet match.
          if ((_portrait && Width > Height) || (false == _portrait && Height > Width))
          {
            Width = _portrait ? current.Width * scale : current.Height * scale;
            Height = _portrait ? current.Height * scale : current.Width * scale;
          }
        }
      }
    }

    public string SizeLabel => UnitSelectionList[SelectedUnitIndex];

    private void UpdatePageSizeFromWidthHeight()
    {
      for (int i = 0; i < _allPages.Length; i++)
      {
        StandardPage item = _allPages[i];
        // Converts the dialog's values into each sheet's own units and unswaps landscape before
        // comparing. Landscape 297 x 210 mm compares as 210 x 297 and matches A4.
        double scale = RhinoMath.UnitScale(UnitSystem, item.UnitSystem);
        double w = _portrait ? _width * scale : _height * scale;
        double h = _portrait ? _height * scale : _width * scale;
        if (Math.Abs(item.Width - w) < 0.001 && Math.Abs(item.Height - h) < 0.001)
        {
          // setting SelectedSizeIndex will cause an update on width/height. Make sure
          // we don't do that here
          SelectedSizeIndex = i;
          return;
        }
      }
      // No match selects Custom, whose zero dimensions leave Width and Height unchanged.
      SelectedSizeIndex = 0;
    }

    public double Width
    {
      get { return _width; }
      set
      {
        if (!SetProperty(value, ref _width))
          return;

        if (m_is_updating) return;
        try
        {
          m_is_updating = true;
          // The flag stops the resulting SelectedSizeIndex change from writing back into Width and
          // Height.
          UpdatePageSizeFromWidthHeight();
          UpdateMaxDetailScaling();
        }
        finally
        {
          m_is_updating = false;
        }
      }
    }

    public double Height
    {
      get { return _height; }
      set
      {
        if (!SetProperty(value, ref _height))
          return;

        if (m_is_updating) return;
        try
        {
          m_is_updating = true;
          UpdatePageSizeFromWidthHeight();
          UpdateMaxDetailScaling();
        }
        finally
        {
          m_is_updating = false;
        }
      }
    }

    public UnitSystem UnitSystem
    {
      get
      {
        switch (SelectedUnitIndex)
        {
          case 0: return UnitSystem.Inches;
          case 1: return UnitSystem.Centimeters;
          case 2: return UnitSystem.Millimeters;
        }
        // Any index outside 0..2 is treated as millimetres.
        return UnitSystem.Millimeters;
      }
    }

    public void SetUnitSystem(UnitSystem us)
    {
      // Units other than these three leave the selection unchanged.
      if (us == UnitSystem.Inches) SelectedUnitIndex = 0;
      if (us == UnitSystem.Centimeters) SelectedUnitIndex = 1;
      if (us == UnitSystem.Millimeters) SelectedUnitIndex = 2;
    }

    private int _selectedUnitIndex;
    public int SelectedUnitIndex
    {
      get { return _selectedUnitIndex; }
      set
      {
        // Read before the index changes, so the scale converts from the old units to the new ones.
        var us = UnitSystem;
        if (SetProperty(value, ref _selectedUnitIndex))
        {
          RaisePropertyChanged(nameof(SizeLabel));

          // Going from inches to millimetres gives a scale of 25.4, so a Width of 8.5 becomes
          // 215.9.
          var scale = RhinoMath.UnitScale(us, UnitSystem);
          var spacing = _detailSpacing;
          Width = scale * _width;
          Height = scale * _height;
          // The maximum is recomputed before the spacing is assigned, so the clamp uses the
          // rescaled limit.
          UpdateMaxDetailScaling();
          DetailSpacing = scale * spacing;
        }
      }
    }

#endregion PublicProperties
  }
}
