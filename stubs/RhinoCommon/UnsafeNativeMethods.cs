// Stand-in for the CAD host's native interop (internal; the host's own plug-ins may call it).
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

internal static class UnsafeNativeMethods
{
  #region toolbar manager
  internal enum ToolBarManagerCursorConsts
  {
    SHIFT_CURSOR = 0,
    CTRL_CURSOR = 1,
    SHIFTCTRL_CURSOR = 2,
    MOVE_CURSOR = 3,
    COPY_CURSOR = 4,
    LINK_CURSOR = 5,
    DELETE_CURSOR = 6
  }

  /// <summary>The host's stock toolbar drag cursors: here the system cursors of the same kind.</summary>
  internal static IntPtr CRhinoUiToolBarManager_GetStockCursor(ToolBarManagerCursorConsts which)
  {
    switch (which)
    {
      case ToolBarManagerCursorConsts.MOVE_CURSOR: return System.Windows.Forms.Cursors.SizeAll.Handle;
      case ToolBarManagerCursorConsts.COPY_CURSOR: return System.Windows.Forms.Cursors.UpArrow.Handle;
      case ToolBarManagerCursorConsts.LINK_CURSOR: return System.Windows.Forms.Cursors.Hand.Handle;
      case ToolBarManagerCursorConsts.DELETE_CURSOR: return System.Windows.Forms.Cursors.No.Handle;
      default: return System.Windows.Forms.Cursors.Default.Handle;
    }
  }
  #endregion

  #region advanced settings
  /// <summary>The host's advanced settings; a setting nobody set reads 0.</summary>
  internal static readonly Dictionary<Rhino.Runtime.AdvancedSetting, int> AdvancedSettings = new Dictionary<Rhino.Runtime.AdvancedSetting, int>();

  internal static int CRhAdvancedSettings_GetInt(Rhino.Runtime.AdvancedSetting setting)
  {
    int value;
    return AdvancedSettings.TryGetValue(setting, out value) ? value : 0;
  }
  #endregion

  #region GDI
  [DllImport("gdi32.dll")]
  internal static extern IntPtr SelectObject(IntPtr hdc, IntPtr hgdiobj);

  [DllImport("gdi32.dll")]
  internal static extern uint GetFontData(IntPtr hdc, uint dwTable, uint dwOffset, [Out] byte[] lpvBuffer, uint cbData);

  [DllImport("gdi32.dll")]
  [return: MarshalAs(UnmanagedType.Bool)]
  internal static extern bool DeleteObject(IntPtr hObject);
  #endregion

  #region commands plug-in hooks (kept for the host to call)
  internal static Delegate BlockPropertiesHook, DropFileOnRhinoHook, GetBlockAttributeValuesHook, SetBlockAttributeValuesHook, GetTextFieldHook, IsAnnotationStylePageHook;
  /// <summary>Keeps the commands plug-in's callbacks: block properties window, file drop, block attribute values, text field picker, annotation style page check.</summary>
  internal static void CRhCmnCommandsCallbacks_SetHooks(Delegate blockProperties, Delegate dropFileOnRhino, Delegate getBlockAttributeValues, Delegate setBlockAttributeValues, Delegate getTextField, Delegate isAnnotationStylePage)
  {
    BlockPropertiesHook = blockProperties; DropFileOnRhinoHook = dropFileOnRhino; GetBlockAttributeValuesHook = getBlockAttributeValues;
    SetBlockAttributeValuesHook = setBlockAttributeValues; GetTextFieldHook = getTextField; IsAnnotationStylePageHook = isAnnotationStylePage;
  }
  #endregion

  #region layer utilities (the document's layers)
  /// <summary>Fills the array with the indices of the layers of the selected objects; returns their count.</summary>
  internal static int CRhinoLayerUtilities_ExpandSelectObjectlayers(uint docSerialNumber, IntPtr pLayerIndices)
  {
    var doc = Rhino.RhinoDoc.FromRuntimeSerialNumber(docSerialNumber);
    var array = Rhino.Runtime.InteropWrappers.SimpleArrayInt.FromPointer(pLayerIndices);
    if (doc == null || array == null) return 0;
    var indices = new SortedSet<int>();
    foreach (var obj in doc.Objects.GetSelectedObjects(false, false)) indices.Add(obj.Attributes.LayerIndex);
    array.m_items.Clear();
    array.m_items.AddRange(indices);
    return array.m_items.Count;
  }
  #endregion
}
