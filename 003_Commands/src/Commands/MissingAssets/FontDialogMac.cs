/*
 * Shows a font picker: list boxes for family, typeface and size drive a preview text area, and OK
 * converts the chosen Eto font into a Rhino document font. UpdatePreview is the one place that
 * changes the selected font. While it syncs the three lists it holds m_updating set, so the
 * selection-change handlers it triggers return at once instead of recursing. On load the dialog
 * restores its saved position or applies a fallback size, then shows an 18-point bold serif font
 * as the starting selection. The position is saved once, when the dialog closes.
 */
using Rhino.UI;
using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Runtime;
using Rhino.UI.Annotations;
using Eto;
using System.Linq;

namespace Commands.Commands.MissingAssets
{
  public class FontDialogMac : Dialog<bool>
  {
    /// <summary>
    /// Cleared after the first save so that a repeated closing does not save the position again.
    /// </summary>
    bool SaveDlgSizeAndPositionOnClose { get; set; } = true;

    Size DefaultSize { get; set; } = Size.Empty;

    public FontDialogMac()
    {
      Title = Localization.LocalizeString("Select a Font", 3327);
      MinimumSize = new Size(480, 400 + 40);
      Resizable = true;
      // Starts as false, so any close other than OK reports false.
      Result = false;
      WindowStyle = WindowStyle.Default;
      InitializeComponents();
      InitializeLayout();

      LoadComplete += OnLoadComplete;
      UnLoad += OnUnLoad;
      this.UseRhinoStyle();
    }

    TextArea m_preview;
    /// <summary>
    /// Gets or sets the font.
    /// </summary>
    /// <value>
    /// The font.
    /// </value>
    public Rhino.DocObjects.Font Font { get; set; }
    /// <summary>
    /// Assigned only by UpdatePreview. The list handlers read its size, family and typeface, so
    /// they rely on DisplayData having run on load first.
    /// </summary>
    Font m_selectedFont;
    ListBox m_fontList;
    ListBox m_fontStyles;
    ListBox m_fontSizes;
    /// <summary>
    /// Reentrancy guard for UpdatePreview and the list handlers.
    /// </summary>
    bool m_updating;

    void InitializeComponents()
    {
      m_preview = new TextArea { Wrap = true, Size = new Size(-1, 100) };
      m_preview.Text = Localization.LocalizeString("The quick brown fox jumps over the lazy dog", 3328);

      m_fontList = FontList();
      m_fontStyles = FontStyles();
      m_fontSizes = FontSizes();

      DefaultButton = new Button();
      DefaultButton.Text = Localization.LocalizeString("O&K", 3329);
      DefaultButton.Click += OnOkButtonClicked;

      AbortButton = new Button();
      AbortButton.Text = Localization.LocalizeString("C&ancel", 3330);
      AbortButton.Click += OnCancelButtonClicked;
    }

    void InitializeLayout()
    {
      var buttonLayout = new TableLayout
      {
        Spacing = new Size(5, 5),
        Rows =
        {
          new TableRow
          {
            // Button order follows the platform: on macOS Cancel comes before OK, elsewhere OK
            // comes first.
            ScaleHeight = true,
            Cells =
            {
              (TableCell) null,
              HostUtils.RunningOnOSX ? AbortButton : DefaultButton,
              HostUtils.RunningOnOSX ? DefaultButton : AbortButton
            }
          }
        }
      };

      var familyLayout = new TableLayout
      {
        Rows =
        {
          new TableRow(new TableCell(new Label{Text = Localization.LocalizeString("Font family:", 3331)})),
          new TableRow(new TableCell(m_fontList, true)) { ScaleHeight = true }
        }
      };
      var stylesLayout = new TableLayout
      {
        Rows =
        {
          new TableRow(new TableCell(new Label{Text = Localization.LocalizeString("Typeface:", 3332)})),
          new TableRow(m_fontStyles) { ScaleHeight = true }
        }
      };
      var sizeLayout = new TableLayout
      {
        Rows =
        {
          new TableRow(new TableCell(new Label{Text = Localization.LocalizeString("Size:", 3333)})),
          new TableRow(m_fontSizes) { ScaleHeight = true }
        }
      };

      var previewLayout = new TableLayout { Rows = { new TableRow(new TableCell(familyLayout, true), stylesLayout, sizeLayout) } };

      var itemLayout = new TableLayout
      {
        Padding = new Padding(10),
        Spacing = new Size(5, 5),
        Rows ={
          new TableRow(previewLayout),
          new TableRow(m_preview) { ScaleHeight = true },
          new TableRow(buttonLayout)
        }
      };

      Content = itemLayout;
    }
    private void OnLoadComplete(object sender, EventArgs e)
    {
      // If no saved position is restored and the size is not positive, the dialog either gets a
      // 350x450 minimum (when no DefaultSize and a zero minimum) or takes DefaultSize when no
      // saved settings child exists.
      if (!this.RestorePosition(GetType()))
      {
        if (!(this.Size.Width > 0 && this.Size.Height > 0))
        {
          if (DefaultSize.Equals(Size.Empty))
          {
            if (MinimumSize.IsZero)
              MinimumSize = new Size(350, 450);
          }
          else
          {

            if (this.SettingsChildFromWindowType(GetType()) == null)
              Size = DefaultSize;
          }
        }
      }

      Rhino.UI.Internal.TabPanels.ExtensionMethods.ForceOnScreen(this);

      // The initial font is displayed before events are marked enabled, so the lists are already
      // populated when the user first interacts.
      DisplayData();
      EnableDisableControls();
      RegisterControlEvents();
    }
    private void OnUnLoad(object sender, EventArgs e)
    {
      UnRegisterControlEvents();
    }



    protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
    {
      if (SaveDlgSizeAndPositionOnClose)
        this.SavePosition(GetType());

      SaveDlgSizeAndPositionOnClose = false;

      base.OnClosing(e);
    }
    /// <summary>
    /// Only toggles the flag; calling it twice has no further effect.
    /// </summary>
    void RegisterControlEvents()
    {
      if (EventsEnabled)
        return;

      EventsEnabled = true;
    }
    void UnRegisterControlEvents()
    {
      if (!EventsEnabled)
        return;

      EventsEnabled = false;
    }

    void DisplayData()
    {
      UpdatePreview(Eto.Drawing.Fonts.Serif(18, FontStyle.Bold));
    }

    void EnableDisableControls()
    {
    }
    bool EventsEnabled { get; set; }

    /// <summary>
    /// Sets up the font list box.
    /// </summary>
    ListBox FontList()
    {
      m_fontList = new ListBox { Size = new Size(300, 180) };
      
      // Families are keyed by plain Name for the handler's lookup; ToDictionary throws if two
      // families share a name.
      var lookup = Eto.Drawing.Fonts.AvailableFontFamilies.ToDictionary(r => r.Name);
      // Appends the localized name only when it differs, for example "Name (LocalName)".
      Func<FontFamily, string> getName = (ff) =>
      {
        var s = ff.Name;
        if (ff.LocalizedName != s)
          s += $" ({ff.LocalizedName})";
        return s;
      };

      // Items are sorted by Name; the item Key holds the plain Name so that the selection maps
      // straight back into lookup.
      m_fontList.Items.AddRange(lookup.Values.OrderBy(r => r.Name).Select(r => new ListItem { Text = getName(r), Key = r.Name }).OfType<IListItem>());
      m_fontList.SelectedIndexChanged += (sender, e) =>
      {
        if (m_updating || m_fontList.SelectedKey is null)
          return;
        var family = lookup[m_fontList.SelectedKey];
        // A family with no typefaces is built with no style; otherwise its first typeface is used.
        // Either way the current size and decoration are kept.
        var font = family.Typefaces?.FirstOrDefault() is null ? new Font(family, m_selectedFont.Size, FontStyle.None, m_selectedFont.FontDecoration) : new Font(family.Typefaces?.FirstOrDefault(), m_selectedFont.Size, m_selectedFont.FontDecoration);
        UpdatePreview(font);
      };

      return m_fontList;
    }

    internal static string DescribeTypeface(FontTypeface type)
    {
      var s = type.Name;
      if (type.LocalizedName != s)
        s += $" ({type.LocalizedName})";
      return s;
    }

    ListBox FontStyles()
    {
      m_fontStyles = new ListBox { Size = new Size(150, 100) };
      
      m_fontStyles.SelectedIndexChanged += (sender, e) =>
      {
        if (m_updating)
          return;
        // The typeface is matched by name within the currently selected family; if there is no
        // match, nothing changes.
        var typeface = m_selectedFont.Family.Typefaces.FirstOrDefault(r => r.Name == m_fontStyles.SelectedKey);
        if (typeface != null)
        {
          UpdatePreview(new Font(typeface, m_selectedFont.Size, m_selectedFont.FontDecoration));
        }
      };
      return m_fontStyles;
    }
    ListBox FontSizes()
    {
      m_fontSizes = new ListBox { Size = new Size(60, 100) };
      // Produces 6 to 19 in whole steps with half steps from 7.5 to 14.5, then 20 to 40 by 2, 44
      // to 96 by 4 and 104 to 144 by 8.
      for (float f = 6f; f < 20f; f++)
      {
        m_fontSizes.Items.Add(f.ToString(), f.ToString());
        if (f > 6f && f < 15f)
        {
          float f2 = f + 0.5f;
          m_fontSizes.Items.Add(f2.ToString(), f2.ToString());
        }
      }
      for (float f2 = 20f; f2 <= 40; f2 += 2f)
      {
        m_fontSizes.Items.Add(f2.ToString(), f2.ToString());
      }
      for (float f2 = 44f; f2 <= 96; f2 += 4f)
      {
        m_fontSizes.Items.Add(f2.ToString(), f2.ToString());
      }
      for (float f2 = 104f; f2 <= 144; f2 += 8f)
      {
        m_fontSizes.Items.Add(f2.ToString(), f2.ToString());
      }

      m_fontSizes.SelectedIndexChanged += (sender, e) =>
      {
        if (m_updating)
          return;
        // Keys are the same float-to-string text used when the list was built, so parsing recovers
        // the size.
        if (float.TryParse(m_fontSizes.SelectedKey, out var size))
        {
          UpdatePreview(new Font(m_selectedFont.Typeface, size, m_selectedFont.FontDecoration));
        }
      };
      return m_fontSizes;
    }

    Font RhinoToEto(Rhino.DocObjects.Font font)
    {
      return Functions.FontToEto(font);
    }

    Rhino.DocObjects.Font EtoToRhino(Font font)
    {
      // Falls back to the default Rhino font when no Rhino font matches the family and typeface
      // names.
      return Functions.RhinoFont(font.FamilyName, font.Typeface.Name) ?? Functions.DefaultRhinoFont;
    }

    void OnCancelButtonClicked(object sender, EventArgs e)
    {
      Close(false);
    }

    void OnOkButtonClicked(object sender, EventArgs e)
    {
      // Font is set only on OK; Cancel leaves it untouched.
      Font = EtoToRhino(m_selectedFont);
      Close(true);
    }
    void UpdatePreview(Font font, bool forceNewFamily = false)
    {
      if (m_updating)
        return;

      m_updating = true;
      // The typeface list is rebuilt only on the first call, when the family changes, or when
      // forced, so switching style or size keeps the existing items.
      var updateFamilies = m_selectedFont is null || m_selectedFont.Family != font.Family;
      m_selectedFont = font;
      DataContext = m_selectedFont;
      m_preview.Font = m_selectedFont;
      m_preview.Invalidate();
      var family = m_selectedFont.Family;
      if (updateFamilies || forceNewFamily)
      {
        m_fontStyles.Items.Clear();
        m_fontStyles.Items.AddRange(family.Typefaces.Select(r => new ListItem { Text = DescribeTypeface(r), Key = r.Name }).OfType<IListItem>());
      }
      // Setting these keys fires the lists' change events, but the handlers return because
      // m_updating is still set.
      m_fontStyles.SelectedKey = m_selectedFont.Typeface.Name;
      m_fontList.SelectedKey = family.Name;
      m_fontSizes.SelectedKey = font.Size.ToString();
      m_updating = false;
    }
  }
}
