/*
 * A drop-down that opens a filterable pop-up of its item texts below itself on a primary click, on
 * Down or F4, or on a typed character that seeds the search. Item texts are read from DataStore
 * through ItemTextBinding. When the pop-up closes, its picked index is written back to
 * SelectedIndex. While m_popup is non-null, no second pop-up can open.
 */
using System.Collections.Generic;
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI.Controls;
using Rhino.UI.Internal.TabPanels.Controls;
using Rhino.UI.Theme;

namespace Commands.UI
{
  class BlockNameDropDown : DropDown
  {
    /// <summary>
    /// Non-null from OpenPopUp until one dispatch cycle after the pop-up closes, and this is what
    /// blocks a second pop-up.
    /// </summary>
    BlockNameFilterPopUp m_popup;

    protected override void OnMouseDown(MouseEventArgs e)
    {
      base.OnMouseDown(e);

      if (e.Buttons != MouseButtons.Primary)
        return;

      e.Handled = true;
      OpenPopUp(string.Empty);
    }

    protected override void OnKeyDown(KeyEventArgs e)
    {
      if (e.Key == Keys.Down || e.Key == Keys.F4)
      {
        e.Handled = true;
        OpenPopUp(string.Empty);
      }
      else if (IsSearchCharacter(e))
      {
        e.Handled = true;
        // The typed character becomes the pop-up's starting filter, e.g. typing 'w' opens the list
        // already narrowed to names containing 'w'.
        OpenPopUp(e.KeyChar.ToString());
      }

      base.OnKeyDown(e);
    }

    protected override void OnUnLoad(System.EventArgs e)
    {
      base.OnUnLoad(e);
      // An open pop-up is closed when the control unloads, so it does not stay on screen without
      // its drop-down.
      m_popup?.Close();
    }

    /// <summary>
    /// Accepts only printable characters: control, whitespace and private-use characters are
    /// rejected, as is any key pressed with Control, Alt or Application, so shortcuts never start a
    /// search; Shift is allowed, so 'A' counts.
    /// </summary>
    internal static bool IsSearchCharacter(KeyEventArgs e)
    {
      char ch = e.KeyChar;

      if (char.IsControl(ch) || char.IsWhiteSpace(ch))
        return false;

      if (char.GetUnicodeCategory(ch) == System.Globalization.UnicodeCategory.PrivateUse)
        return false;

      const Keys applicationModifiers = Keys.Control | Keys.Alt | Keys.Application;
      return (e.Modifiers & applicationModifiers) == Keys.None;
    }

    void OpenPopUp(string filterText)
    {
      // Returns early while a pop-up is open or not yet released, and when the control is
      // disabled.
      if (m_popup is not null || !Enabled)
        return;

      var names = new List<string>();
      if (DataStore is not null)
      {
        foreach (var item in DataStore)
        {
          // Null texts become empty strings so each list position still matches its DataStore
          // index, which SelectedIndex relies on.
          names.Add(ItemTextBinding.GetValue(item) ?? string.Empty);
        }
      }

      // With no items there is nothing to pick, so no pop-up opens.
      if (names.Count == 0)
        return;

      m_popup = new BlockNameFilterPopUp(names, SelectedIndex, filterText);

      var location = PointToScreen(new PointF(0, Height));
      m_popup.Location = new Point((int)System.Math.Round(location.X), (int)System.Math.Round(location.Y));
      // Width is the drop-down's width but never less than 200; height comes from the pop-up's own
      // row count.
      m_popup.Size = new Size(System.Math.Max(Width, 200), m_popup.PreferredHeight);
      m_popup.Owner = ParentWindow;
      m_popup.Closed += OnPopUpClosed;
      m_popup.Show();
    }

    void OnPopUpClosed(object sender, System.EventArgs e)
    {
      var popup = (BlockNameFilterPopUp)sender;
      // PickedIndex stays -1 when the pop-up closes without a pick, e.g. on Escape, which leaves
      // the selection unchanged.
      if (popup.PickedIndex >= 0)
        SelectedIndex = popup.PickedIndex;

      // Defer nulling m_popup by one dispatch cycle to prevent OpenPopUp from
      // running inside the Closed event handler's call stack.
      Application.Instance.AsyncInvoke(() => m_popup = null);

      if (!IsDisposed)
        Focus();
    }
  }
}
