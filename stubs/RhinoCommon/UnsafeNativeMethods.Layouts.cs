// Stand-in for the CAD host's native interop: layouts copied into a headless document, and the save-file step
// (the file name asked on the command line when dialogs are suppressed, else in a save dialog).
using System;
using System.Linq;
using System.Runtime.InteropServices;
using Rhino;

internal static partial class UnsafeNativeMethods
{
  /// <summary>A headless document with the layouts of the viewport ids and the model (layers and objects) they show; its
  /// serial number, or 0 when no layout of the ids is in the document.</summary>
  internal static uint RHC_ExportLayoutsToHeadless(uint docSerialNumber, IntPtr pLayoutIds)
  {
    var from = RhinoDoc.FromRuntimeSerialNumber(docSerialNumber);
    var ids = pLayoutIds == IntPtr.Zero ? null : GCHandle.FromIntPtr(pLayoutIds).Target as Rhino.Runtime.InteropWrappers.SimpleArrayGuid;
    if (from == null || ids == null) return 0;
    var wanted = ids.ToArray();
    var pages = from.Views.GetPageViews().Where(p => wanted.Contains(p.MainViewport.Id)).ToList();
    if (pages.Count == 0) return 0;
    var to = RhinoDoc.CreateHeadless(null);
    to.ModelUnitSystem = from.ModelUnitSystem;
    to.PageUnitSystem = from.PageUnitSystem;
    var layerIndex = new System.Collections.Generic.Dictionary<int, int>();
    foreach (var layer in from.Layers.Where(l => !l.IsDeleted))
    {
      var copy = new Rhino.DocObjects.Layer();
      copy.CopyAttributesFrom(layer);
      copy.Name = layer.Name;
      layerIndex[layer.Index] = to.Layers.Add(copy);
    }
    foreach (var obj in from.Objects.Where(o => !o.IsDeleted && o.Geometry != null).ToList())
    {
      var attributes = obj.Attributes?.Duplicate() ?? new Rhino.DocObjects.ObjectAttributes();
      if (layerIndex.TryGetValue(attributes.LayerIndex, out int index)) attributes.LayerIndex = index;
      to.Objects.Add(obj.Geometry.Duplicate(), attributes);
    }
    foreach (var page in pages)
      to.HeadlessLayouts.Add(Tuple.Create(new Rhino.DocObjects.ViewInfo(page.MainViewport) { Name = page.PageName }, page.PageWidth, page.PageHeight));
    return to.RuntimeSerialNumber;
  }

  /// <summary>Asks for the file to write the document to; null when cancelled. With dialogs suppressed the name is asked on
  /// the command line, else in a save dialog.</summary>
  static string AskSaveFileName(Rhino.FileIO.FileWriteOptions options)
  {
    if (options == null || options.SuppressDialogBoxes)
    {
      string path = string.Empty;
      if (Rhino.Input.RhinoGet.GetString("Name of the file to save", false, ref path) != Rhino.Commands.Result.Success) return null;
      path = path.Trim(' ', '"');
      return string.IsNullOrEmpty(path) ? null : path;
    }
    using (var dialog = new Eto.Forms.SaveFileDialog())
    {
      dialog.Filters.Add(new Eto.Forms.FileFilter("Model files", ".3dm"));
      return dialog.ShowDialog((Eto.Forms.Control)null) == Eto.Forms.DialogResult.Ok ? dialog.FileName : null;
    }
  }

  /// <summary>Asks for the file (and its options) and writes the document to it; false when cancelled or not written.</summary>
  internal static bool RHC_GetWriteFileOptionsAndWrite2(uint docSerialNumber, IntPtr pOptions, IntPtr pOptionsReturned)
  {
    var doc = RhinoDoc.FromRuntimeSerialNumber(docSerialNumber);
    var returned = Rhino.FileIO.FileWriteOptions.FromPointer(pOptionsReturned);
    if (doc == null || !RHC_RhinoWriteFilePathAndOptionsDialog(docSerialNumber, pOptions, pOptionsReturned)) return false;
    return doc.WriteFile(returned.GetFileName(), returned);
  }

  /// <summary>Asks for the file (and its options) to write the document to, without writing it; false when cancelled.</summary>
  internal static bool RHC_RhinoWriteFilePathAndOptionsDialog(uint docSerialNumber, IntPtr pOptions, IntPtr pOptionsReturned)
  {
    var options = Rhino.FileIO.FileWriteOptions.FromPointer(pOptions);
    var returned = Rhino.FileIO.FileWriteOptions.FromPointer(pOptionsReturned);
    if (RhinoDoc.FromRuntimeSerialNumber(docSerialNumber) == null || returned == null) return false;
    var path = AskSaveFileName(options);
    if (path == null) return false;
    if (options != null)
    {
      returned.SuppressDialogBoxes = options.SuppressDialogBoxes;
      returned.AllowUserInterfaceWithHeadlessDocument = options.AllowUserInterfaceWithHeadlessDocument;
      returned.CreateBackupFiles = options.CreateBackupFiles;
      returned.CreateOtherBackupFiles = options.CreateOtherBackupFiles;
      returned.BackupFileFolder = options.BackupFileFolder;
    }
    returned.SetFileName(path);
    return true;
  }
}
