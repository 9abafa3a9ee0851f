/*
 * Hosts two calculator views in a Rhino docked panel, under a top row of switch, copy, paste and
 * options buttons. Both views are built once, and changing mode only swaps which one fills the
 * holder panel, so each view keeps its own state. The starting mode comes from the command's
 * stored last mode. Four document events are subscribed while the panel lives, and each one makes
 * both views re-read the display precision. The subscriptions are dropped in PanelClosing.
 */
using System;
using System.Runtime.InteropServices;

using Rhino;
using Rhino.DocObjects.Tables;
using Rhino.Input.Custom;
using Rhino.Resources;
using Rhino.UI;
using Rhino.UI.Controls;

using Eto.Drawing;
using Eto.Forms;

using Commands.Commands.Calc.Commands;
using Commands.Commands.Calc.Calculators;

namespace Commands.Commands.Calc.Views
{
  /// <summary>
  /// A docked panel hosting the calculator. The standard and RPN surfaces are
  /// two views, switched between with a button.
  /// </summary>
  [Guid("B27F1896-9CA7-459b-9D76-CFA509F61BFB")]
  public class CalculatorPanel : Panel, IPanel
  {
    /// <summary>
    /// The id is read from the class's Guid attribute, so the attribute value is what Rhino's panel
    /// lookups match against.
    /// </summary>
    public static Guid PanelId => typeof(CalculatorPanel).GUID;

    /// <summary>The panel for the active document, or null.</summary>
    public static CalculatorPanel Panel
    {
      get
      {
        var doc = RhinoDoc.ActiveDoc;
        // Returns null when no document is active. Otherwise it returns that document's instance
        // from Panels.GetPanel.
        return doc != null ? Panels.GetPanel<CalculatorPanel>(doc) : null;
      }
    }

    /// <summary>
    /// Both views live for the panel's lifetime. SetMode only reassigns m_holder.Content, so a
    /// view's entries survive switching away and back.
    /// </summary>
    readonly StandardCalculatorView m_standard = new StandardCalculatorView();
    readonly RpnCalculatorView m_rpn = new RpnCalculatorView();
    readonly Panel m_holder = new Panel();

    readonly ImageButton m_switchButton;
    readonly ImageButton m_copyButton;
    readonly ImageButton m_pastebutton;
    readonly ImageButton m_menuButton;

    CalculatorMode m_mode;

    /// <summary>
    /// The stored delegates are the exact instances that were subscribed, so they can be removed
    /// later. A null field means that event is not currently hooked.
    /// </summary>
    EventHandler<DocumentEventArgs> m_new_document;
    EventHandler<DocumentOpenEventArgs> m_end_open_document;
    EventHandler<DocumentEventArgs> m_active_document_changed;
    EventHandler<DocumentEventArgs> m_document_properties_changed;

    /// <summary>
    /// Used by the copy and paste buttons so they act only on the view that is shown.
    /// </summary>
    CalculatorView ActiveView => m_mode == CalculatorMode.Standard ? (CalculatorView)m_standard : m_rpn;

    public CalculatorPanel(uint documentSerialNumber)
    {
      var buttonLayout = new TopRowButtonLayout
      {
        ItemPadding = new Padding(0),
        CenterAlign = false
      };

      m_switchButton = new ImageButton();
      // Toggles between the two modes and persists the new mode, so the next panel opens in it.
      m_switchButton.Click += (sender, e) => SetMode(m_mode == CalculatorMode.Standard ? CalculatorMode.ReversePolish : CalculatorMode.Standard, true);
      buttonLayout.Items.Add(m_switchButton);

      m_copyButton = new ImageButton(ResourceIds.StandardCopyCtrlCSvg, null, Localization.LocalizeString("Copy", 4163));
      m_copyButton.Click += (sender, e) => ActiveView?.Copy();
      buttonLayout.Items.Add(m_copyButton);

      m_pastebutton = new ImageButton(ResourceIds.StandardPasteCtrlVSvg, null, Localization.LocalizeString("Paste", 4164));
      m_pastebutton.Click += (sender, e) => ActiveView?.Paste();
      buttonLayout.Items.Add(m_pastebutton);

      m_menuButton = new ImageButton(ResourceIds.Svg_PanelsHamburgerSvg, null, Localization.LocalizeString("Options", 4165));
      // The menu is built on each press, so its check states reflect the command's current
      // settings.
      m_menuButton.MouseDown += OnShowOptionsMenu;
      buttonLayout.Items.Add(m_menuButton);

      var layout = new RhinoPanelTableLayout();
      layout.Rows.Add(new TableRow(buttonLayout));
      // ScaleHeight gives the holder all height left below the button row.
      layout.Rows.Add(new TableRow(m_holder) { ScaleHeight = true });
      Content = layout;

      KeyDown += (sender, args) =>
      {
        if (args.Key == Keys.Escape)
        {
          // Escape clears only the view in the current mode.
          if (m_mode == CalculatorMode.Standard) m_standard.Clear(); else m_rpn.Clear();
          args.Handled = true;
        }
      };

      // Falls back to Standard when no command instance exists. persist is false so that opening
      // the panel does not rewrite the stored mode.
      var mode = CalcCommand.Instance?.LastMode ?? CalculatorMode.Standard;
      SetMode(mode, persist: false);

      HookRhinoEvents();
    }

    public void HookRhinoEvents()
    {
      // Each null check keeps a repeated call from adding a second subscription for the same
      // event.
      if (m_new_document == null)
        RhinoDoc.NewDocument += m_new_document = OnDocumentChanged;
      if (m_end_open_document == null)
        RhinoDoc.EndOpenDocument += m_end_open_document = OnEndOpenDocument;
      if (m_active_document_changed == null)
        RhinoDoc.ActiveDocumentChanged += m_active_document_changed = OnDocumentChanged;
      if (m_document_properties_changed == null)
        RhinoDoc.DocumentPropertiesChanged += m_document_properties_changed = OnDocumentChanged;
    }

    public void UnhookRhinoEvents()
    {
      // Clearing each field after removal lets HookRhinoEvents subscribe again later.
      if (m_new_document != null) { RhinoDoc.NewDocument -= m_new_document; m_new_document = null; }
      if (m_end_open_document != null) { RhinoDoc.EndOpenDocument -= m_end_open_document; m_end_open_document = null; }
      if (m_active_document_changed != null) { RhinoDoc.ActiveDocumentChanged -= m_active_document_changed; m_active_document_changed = null; }
      if (m_document_properties_changed != null) { RhinoDoc.DocumentPropertiesChanged -= m_document_properties_changed; m_document_properties_changed = null; }
    }

    void OnDocumentChanged(object sender, DocumentEventArgs e) => ApplyPrecisionToViews();

    void OnEndOpenDocument(object sender, DocumentOpenEventArgs e) => ApplyPrecisionToViews();

    void OnShowOptionsMenu(object sender, MouseEventArgs args)
    {
      if (!(sender is ImageButton button)) return;

      var command = CalcCommand.Instance;

      // With no command instance, both options show as checked.
      var scaleText = new CheckMenuItem { Text = Localization.LocalizeString("Scale button labels", 4166), Checked = command?.ScaleText ?? true };
      // If there is no command, the choice is not stored, but the views are still rescaled at
      // once.
      scaleText.CheckedChanged += (s, e) => { if (command != null) command.ScaleText = scaleText.Checked; ApplyScalingToViews(); };

      var useDocumentPrecision = new CheckMenuItem { Text = Localization.LocalizeString("Use document display precision", 4167), Checked = command?.UseDocumentPrecision ?? true };
      useDocumentPrecision.CheckedChanged += (s, e) => { if (command != null) command.UseDocumentPrecision = useDocumentPrecision.Checked; ApplyPrecisionToViews(); };

      var menu = new ContextMenu();
      menu.Items.Add(scaleText);
      menu.Items.Add(useDocumentPrecision);
      // Setting Y to the button's height opens the menu just below the button.
      menu.Show(button, new PointF { X = 0, Y = (float)button.Height });
    }

    void ApplyScalingToViews()
    {
      m_standard.ApplyScaling();
      m_rpn.ApplyScaling();
    }

    /// <summary>
    /// Both views are updated, not just the visible one, so a hidden view is already current when
    /// it is switched in.
    /// </summary>
    void ApplyPrecisionToViews()
    {
      m_standard.ApplyPrecision();
      m_rpn.ApplyPrecision();
    }

    /// <summary>Switch to the standard algebraic calculator.</summary>
    public void ShowStandard() => SetMode(CalculatorMode.Standard, true);

    /// <summary>Switch to the RPN calculator.</summary>
    public void ShowRpn() => SetMode(CalculatorMode.ReversePolish, true);

    void SetMode(CalculatorMode mode, bool persist)
    {
      m_mode = mode;
      // The cast gives the conditional a common type; the two views share no type narrower than
      // Control here.
      m_holder.Content = mode == CalculatorMode.Standard ? (Control)m_standard : m_rpn;
      // The switch button always shows the icon and tooltip of the mode it switches to, not the
      // current one.
      m_switchButton.Image = Icon(mode == CalculatorMode.Standard ? ResourceIds.UtilitiesUtilitiesRPNCalculatorSvg : ResourceIds.UtilitiesCalculatorSvg);
      m_switchButton.ToolTip = mode == CalculatorMode.Standard ? Localization.LocalizeString("Switch to RPN calculator", 4168) : Localization.LocalizeString("Switch to standard calculator", 4169);

      // Only explicit switches persist, and only when a command instance exists.
      if (persist && CalcCommand.Instance != null)
        CalcCommand.Instance.LastMode = mode;
    }

    static Image Icon(string resourceId)
    {
      // Icons are fetched at a fixed 16 by 16 size.
      return Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(resourceId, new Size(16, 16));
    }

    public void PanelShown(uint documentSerialNumber, ShowPanelReason reason) { }

    public void PanelHidden(uint documentSerialNumber, ShowPanelReason reason) { }

    /// <summary>
    /// PanelShown and PanelHidden do nothing, so the events stay hooked while the panel is hidden
    /// and are released only here.
    /// </summary>
    public void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
      UnhookRhinoEvents();
    }
  }
}
