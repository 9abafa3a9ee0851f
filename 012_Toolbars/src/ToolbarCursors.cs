/*
 * Wraps the native toolbar manager's stock cursor handles in WinForms Cursor objects, created once
 * by the static constructor on the class's first use and exposed through static properties that
 * nothing else sets.
 */
using System;
using Rhino.FileIO;
using Rhino.Runtime;
using System.Windows.Forms;
using Rhino.PlugIns;

namespace Toolbars
{
  static class ToolbarCursors
  {
    public static Cursor ShiftCtrl { get; private set; }

    public static Cursor Shift { get; private set; }

    public static Cursor Ctrl { get; private set; }

    public static Cursor Move { get; private set; }

    public static Cursor Copy { get; private set; }

    public static Cursor Link { get; private set; }

    public static Cursor Delete { get; private set; }

    /// <summary>
    /// Assignments run in a fixed order, so a failure part-way leaves the earlier cursors set and
    /// the rest null; for example, if Move throws, Shift, Ctrl and ShiftCtrl hold cursors while
    /// Move, Copy, Link and Delete stay null.
    /// </summary>
    static ToolbarCursors()
    {
      try {
        Shift = new Cursor(UnsafeNativeMethods.CRhinoUiToolBarManager_GetStockCursor(
          UnsafeNativeMethods.ToolBarManagerCursorConsts.SHIFT_CURSOR));
        Ctrl = new Cursor(UnsafeNativeMethods.CRhinoUiToolBarManager_GetStockCursor(
          UnsafeNativeMethods.ToolBarManagerCursorConsts.CTRL_CURSOR));
        ShiftCtrl = new Cursor(UnsafeNativeMethods.CRhinoUiToolBarManager_GetStockCursor(
          UnsafeNativeMethods.ToolBarManagerCursorConsts.SHIFTCTRL_CURSOR));
        Move = new Cursor(UnsafeNativeMethods.CRhinoUiToolBarManager_GetStockCursor(
          UnsafeNativeMethods.ToolBarManagerCursorConsts.MOVE_CURSOR));
        Copy = new Cursor(UnsafeNativeMethods.CRhinoUiToolBarManager_GetStockCursor(
          UnsafeNativeMethods.ToolBarManagerCursorConsts.COPY_CURSOR));
        Link = new Cursor(UnsafeNativeMethods.CRhinoUiToolBarManager_GetStockCursor(
          UnsafeNativeMethods.ToolBarManagerCursorConsts.LINK_CURSOR));
        Delete = new Cursor(UnsafeNativeMethods.CRhinoUiToolBarManager_GetStockCursor(
          UnsafeNativeMethods.ToolBarManagerCursorConsts.DELETE_CURSOR));
      } catch (Exception ex) {
        // Reporting instead of rethrowing keeps the static constructor from failing, which would
        // otherwise make every later access throw TypeInitializationException.
        HostUtils.ExceptionReport(ex);
      }
    }
  }
}
