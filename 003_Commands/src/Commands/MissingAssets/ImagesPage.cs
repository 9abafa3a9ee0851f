/*
 * Lists the image files that the Rhino document references, flags which ones are present on disk,
 * and lets the user replace, bulk-replace, remove, gather or edit the contents that use them.
 * DisplayDataInternal first fills two parallel arrays, file names and existence flags, and then
 * builds tree grid rows from them. The action methods read file names from the grid's selection or
 * data store and pass them to native RDK functions, several of them inside a single undo record.
 * The two arrays must be refreshed together because ImageFiles reads both at the same index.
 */
using Eto.Forms;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Render;
using Rhino.Runtime.InteropWrappers;
using Rhino.UI;

namespace Commands.Commands.MissingAssets
{
  [Guid("2E5A0094-DC6E-4B90-A114-55608A6F1396")]
  public class ImagesPage : MissingAssetsPage
  {
    /// <summary>
    /// Parallel to m_exists_list: entry i there says whether file i here was found on disk. Both
    /// are null until the first populate.
    /// </summary>
    private string[] m_file_list;
    private List<bool> m_exists_list;

    public override PageType Type => PageType.Images;
    public override string Title => Localization.LocalizeString("Images", 3323);
    /// <summary>
    /// Rebuilds both lists from the same file array, so they always have the same length.
    /// </summary>
    private void PopulateFileAndExistsLists(bool onlyMissing)
    {
      m_file_list = BuildFileList(RhinoDocumentId, onlyMissing);
      m_exists_list = BuildExistsList(m_file_list);
    }

    /// <summary>
    /// Returns an empty array when the serial number no longer resolves to a document, so callers
    /// can take Length without a null check.
    /// </summary>
    internal static string[] BuildFileList(uint doc_id, bool onlyMissing)
    {
      string[] ar = new string[0];
      RhinoDoc doc = RhinoDoc.FromRuntimeSerialNumber(doc_id);
      if (doc != null)
        ar = doc.GetEmbeddedFilesList(onlyMissing);

      return ar;
    }

    /// <summary>
    /// Makes one flag per input entry, in order, so the result lines up with file_list by index.
    /// Any exception from File.Exists counts as missing rather than stopping the loop.
    /// </summary>
    internal static List<bool> BuildExistsList(string[] file_list)
    {
      var ar = new List<bool>();
      for (int i = 0; i < file_list.Length; i++)
      {
        bool exists;
        try
        {
          exists = File.Exists(file_list[i]);
        }
        catch (Exception)
        {
          exists = false;
        }
        ar.Add(exists);
      }
      return ar;
    }

    /// <summary>
    /// Checks the disk under the item's Name, not the document's file list. A null item gives
    /// false.
    /// </summary>
    public override bool ExistsInDocument(AssetListTreeGridItem item)
    {
      if (item == null)
        return false;

      return File.Exists(item.Name);
    }

    /// <summary>
    /// The lists must be populated before ImageFiles runs, because ImageFiles reads them directly.
    /// onlyMissing filters in BuildFileList, and the grid rows only record it.
    /// </summary>
    protected override void DisplayDataInternal(bool onlyMissing)
    {
      PopulateFileAndExistsLists(onlyMissing);
      TreeGridViewControl.DataStore = ImageFiles(onlyMissing, true);
    }

    /// <summary>
    /// Returns an empty collection when the lists are null or empty. Otherwise it makes one
    /// AssetListTreeGridItem per file, carrying its existence flag and the onlyMissing state.
    /// </summary>
    public TreeGridItemCollection ImageFiles(bool onlyMissing, bool sort)
    {
      if (m_file_list == null || m_file_list.Count() == 0)
        return new TreeGridItemCollection();

      var treegriditemcollection = new TreeGridItemCollection();
      int count = m_file_list.Length;
      if (count <= 0)
        return treegriditemcollection;
      if (sort)
      {
        var ar = new List<Tuple<string, bool>>();
        for (int i = 0; i < count; i++)
          ar.Add(new Tuple<string, bool>(m_file_list[i], m_exists_list[i]));

        // The second ordering is stable and replaces the first as the primary key. Existing files
        // (true) therefore come first, and names stay ascending within each group. Example:
        // missing b.png, existing c.png and existing a.png become a.png, c.png, b.png.
        ar = ar.OrderBy(i => i.Item1).OrderByDescending(i => i.Item2).ToList();
        foreach (var t in ar)
        {
          AssetListTreeGridItem node = new AssetListTreeGridItem(t.Item1)
          {
            TreeGrid = TreeGridViewControl, 
            Exists = t.Item2,
            OnlyMissingAssetsUiState = onlyMissing
          };
          treegriditemcollection.Add(node);
        }
      }
      else
      {
        for (int i = 0; i < count; i++)
        {
          AssetListTreeGridItem node = new AssetListTreeGridItem(m_file_list[i])
          {
            TreeGrid = TreeGridViewControl, 
            Exists = m_exists_list[i],
            OnlyMissingAssetsUiState = onlyMissing
          };
          treegriditemcollection.Add(node);
        }
      }
      return treegriditemcollection;
    }

    /// <summary>
    /// Builds (user name, content id string) pairs for the files selected in the grid. Edit later
    /// parses Item2 of such a pair as a Guid.
    /// </summary>
    public override List<Tuple<string, string>> Usage
    {
      get
      {
        var list = new List<Tuple<string, string>>();
        RhinoDoc doc = RhinoDocument;
        if (doc == null)
          return list;

        var selected = TreeGridViewControl.SelectedItems;

        if (selected == null || selected.Count() == 0)
          return list;

        var filenames = new List<string>();
        selected.ToList().ForEach(item =>
        {
          if (item is AssetListTreeGridItem treegriditem)
            filenames.Add(treegriditem.Name);
        });

        // listids is created once and passed to every native call. The final loop pairs the i-th
        // collected name with the i-th entry of this shared array.
        var listids = new SimpleArrayGuid();
        var usednames = new List<string>();
        for (int i = 0; i < filenames.Count; i++)
        {
          // A fresh string array for each file collects the names that the native call reports for
          // that file. The array is disposed after its contents are copied out.
          using (var filenames_on_disk = new ClassArrayString())
          {
            IntPtr pFilenames = filenames_on_disk.NonConstPointer();
            UnsafeNativeMethods.Rdk_Doc_ListFileUsers(doc.RuntimeSerialNumber, filenames[i], pFilenames, listids.NonConstPointer());
            usednames.AddRange(filenames_on_disk.ToArray());
          }
        }
        for (int i = 0; i < usednames.Count; i++)
          list.Add(new Tuple<string,string>(usednames[i], listids[i].ToString()));
        
        return list;
      }
    }

    /// <summary>
    /// Every row currently in the grid, not just the selection. Gives an empty list when the
    /// control or its data store is missing or not a TreeGridItemCollection.
    /// </summary>
    List<string> FileListFromTree
    {
      get
      {
        TreeGridItemCollection tgic = TreeGridViewControl?.DataStore as TreeGridItemCollection;
        var list = new List<string>();
        if (tgic != null)
        {
          foreach (var t in tgic)
          {
            if (t is AssetListTreeGridItem node)
              list.Add(node.Name);
          }
        }
        return list;
      }
    }

    /// <summary>
    /// Works on all listed files and leaves selection aside. Returns false when there is no
    /// document, the list is empty or the folder dialog is cancelled. Otherwise it returns true
    /// even if the native call replaced nothing; the three out values carry the actual counts.
    /// </summary>
    public override bool ReplaceBulk(out int numReplaced, out int numRecovered, out bool typeChanged)
    {
      numReplaced = 0;
      typeChanged = false;
      numRecovered = 0;

      RhinoDoc doc = RhinoDocument;
      if (doc == null)
        return false;

      var filenames = FileListFromTree;
      int count = filenames.Count;
      if (count == 0)
        return false;

      var default_folder = new Rhino.Runtime.InteropWrappers.StringHolder();
      // The folder dialog opens at the RDK textures library folder, which the native call writes
      // into the string holder.
      UnsafeNativeMethods.Rdk_Globals_RhRdkLibrariesTexturesFolder(default_folder.NonConstPointer());
      var dlg = new SelectFolderDialog { Directory = default_folder.ToString() };
      var rc = dlg.ShowDialog(RhinoEtoApp.MainWindow);
      if (DialogResult.Ok != rc)
        return false;

      // The undo record stays open until the block ends, so all the native replacements undo as
      // one step.
      using (new RhinoDocUndoRecord(doc, Localization.LocalizeString("Replace image(s)", 3324)))
      {
        using (var pFilenames = new ClassArrayString())
        {
          foreach (var file in filenames)
            pFilenames.Add(file);

          UnsafeNativeMethods.Rdk_BulkReplaceTextureFiles(doc.RuntimeSerialNumber, pFilenames.ConstPointer(), dlg.Directory, ref typeChanged, ref numReplaced, ref numRecovered);
        }
      }

      return true;
    }

    /// <summary>
    /// Every selected file is pointed at the single image chosen in the dialog. Nothing happens
    /// when the selection is empty, there is no document or the dialog is cancelled.
    /// </summary>
    public override void Replace()
    {
      var selected = TreeGridViewControl.SelectedItems;
      if (selected.Count() <= 0)
        return;

      RhinoDoc doc = RhinoDocument;
      if (doc == null)
        return;

      var filenames = new List<string>();
      foreach (var item in selected.Cast<AssetListTreeGridItem>())
        filenames.Add(item.Name);

      var dlg = new Eto.Forms.OpenFileDialog();
      // The first filter joins every supported extension. The filters after it offer one format
      // each.
      string[] image_types = { ".bmp", ".jpg", ".jpe", ".jpeg", ".png", ".tif", ".tiff", ".tga", ".dds", ".hdr", ".exr" };
      dlg.Filters.Add(new FileFilter("All supported image files", image_types));
      dlg.Filters.Add(new FileFilter("Windows Bitmap", new[] {".bmp"}));
      string[] jpg_exts = { ".jpg", ".jpe", ".jpeg" };
      dlg.Filters.Add(new FileFilter("JPEG - JFIF Compliant", jpg_exts));
      dlg.Filters.Add(new FileFilter("Portable Network Graphics", new[] {".png"}));
      string[] tiff_exts = { ".tif", ".tiff" };
      dlg.Filters.Add(new FileFilter("Tagged Image File Format", tiff_exts));
      dlg.Filters.Add(new FileFilter("Truevision Targa", new[] {".tga"}));
      dlg.Filters.Add(new FileFilter("DDS files", new[] {".dds"}));
      dlg.Filters.Add(new FileFilter("HDRi files", new[] {".hdr"}));
      dlg.Filters.Add(new FileFilter("OpenEXR files", new[] { ".exr" }));
      var rc = dlg.ShowDialog(RhinoEtoApp.MainWindow);
      if (DialogResult.Ok != rc)
        return;

      for (int i = 0; i < filenames.Count(); i++)
        UnsafeNativeMethods.Rdk_ReplaceTexture(doc.RuntimeSerialNumber, filenames[i], dlg.FileName);
    }

    /// <summary>
    /// Strips the selected file references from their textures in one undoable step. Returns true
    /// once the native call has been made.
    /// </summary>
    public override bool Remove()
    {
      RhinoDoc doc = RhinoDocument;
      if (doc == null)
        return false;

      var selected = TreeGridViewControl.SelectedItems;
      if (selected.Count() <= 0)
        return false;

      var row = TreeGridViewControl.SelectedRow;

      var filenames = new Rhino.Runtime.InteropWrappers.ClassArrayString();
      foreach (var item in selected.Cast<AssetListTreeGridItem>())
        filenames.Add(item.Name);

      using (new RhinoDocUndoRecord(doc, Localization.LocalizeString("Delete content", 3325)))
      {
        UnsafeNativeMethods.RdkRemoveTextureFileReferences(doc.RuntimeSerialNumber, filenames.NonConstPointer());
      }
      return true;
    }

    /// <summary>
    /// For each selected file, finds where it actually lives, copies it into the chosen folder
    /// under its bare file name, and retargets textures to the copy. Files from different folders
    /// with the same name land on the same target, and the later copy overwrites the earlier one.
    /// </summary>
    public override bool Gather(out int numReplaced)
    {
      numReplaced = 0;
      RhinoDoc doc = RhinoDocument;
      if (doc == null)
        return false;

      var selected = TreeGridViewControl.SelectedItems;
      if (selected.Count() <= 0)
        return false;

      var filenames = new List<string>();
      foreach (var item in selected.Cast<AssetListTreeGridItem>())
        filenames.Add(item.Name);

      var default_folder = new Rhino.Runtime.InteropWrappers.StringHolder();
      UnsafeNativeMethods.Rdk_Globals_RhRdkLibrariesTexturesFolder(default_folder.NonConstPointer());
      var dlg = new Eto.Forms.SelectFolderDialog { Directory = default_folder.ToString() };
      var rc = dlg.ShowDialog(RhinoEtoApp.MainWindow);
      if (Eto.Forms.DialogResult.Ok != rc)
        return false;

      using (new RhinoDocUndoRecord(doc, Localization.LocalizeString("Replace image(s)",3326)))
      {
        foreach (var filename in filenames)
        {
          string file = Path.GetFileName(filename);
          string target_name = Path.Combine(dlg.Directory, file);
          // A failed lookup, copy or retarget skips only that file. numReplaced counts the
          // successes, so with three files selected and one not found it ends at 2 while the
          // method still returns true.
          try
          {
            File.Copy(Rhino.Render.Utilities.FindFile(doc, filename), target_name, true);
            UnsafeNativeMethods.Rdk_ReplaceTexture(doc.RuntimeSerialNumber, filename, target_name);
            numReplaced++;
          }
          catch
          {
          }
        }
      }

      return true;
    }

    /// <summary>
    /// item is a pair produced by Usage, and Item2 holds the content's instance id. Guid.Parse
    /// throws if that string is not a Guid.
    /// </summary>
    public override bool Edit(Tuple<string, string> item)
    {
      RhinoDoc doc = RhinoDocument;
      if (doc == null)
        return false;

      Guid instanceid = Guid.Parse(item.Item2);
      if (Guid.Empty == instanceid)
        return false;

      RenderContent rc = RenderContent.FromId(doc, instanceid);
      if (rc == null)
        return false;

      RenderContent rc_new = null;
      // Edit opens the content editor. A non-null result replaces the original and that result is
      // returned, with the return inside the using block still closing the undo record. A null
      // result gives false.
      using (new RhinoDocUndoRecord(doc, Localization.LocalizeString("Edit content", 1643)))
      {
        rc_new = rc.Edit();
        if (rc_new != null)
          return rc.Replace(rc_new);
      }

      return false;
    }

    /// <summary>
    /// Both strings stay empty for any control not handled below. Several controls set only
    /// normalOne, leaving normalMany empty.
    /// </summary>
    public override void TipText(MissingImagesDlg.TipControls tipControl, out string normalOne, out string normalMany)
    {
      normalOne = "";
      normalMany = "";

      if (tipControl == MissingImagesDlg.TipControls.Remove)
      {
        normalOne = Localization.LocalizeString("Remove the selected file reference from the texture without deleting the texture", 1104);
        normalMany = Localization.LocalizeString("Remove the selected file references from the textures without deleting the textures", 1092);
        return;
      }
      else if (tipControl == MissingImagesDlg.TipControls.Replace)
      {
        normalOne = Localization.LocalizeString("Browse for a file to replace the selected file", 1179);
        normalMany = Localization.LocalizeString("Browse for files to replace the selected files", 1180);
        return;
      }
      else if (tipControl == MissingImagesDlg.TipControls.Gather)
      {
        normalOne = Localization.LocalizeString("Copy the selected file to a folder and update any textures that reference that file", 1615);
        normalMany = Localization.LocalizeString("Copy all the selected files to a folder and update any textures that reference those files", 1627);
        return;
      }
      else if (tipControl == MissingImagesDlg.TipControls.SearchOnline)
      {
        normalOne = Localization.LocalizeString("Search for the selected file in the online library and attempt to download it", 1630);
        normalMany = Localization.LocalizeString("Search for the selected files in the online library and attempt to download them", 1635);
        return;
      }
      else if (tipControl == MissingImagesDlg.TipControls.EditContent)
      {
        normalOne = Localization.LocalizeString("Edit the selected material and texture", 1640);
        return;
      }
      else if (tipControl == MissingImagesDlg.TipControls.ReplaceBulk)
      {
        normalOne = Localization.LocalizeString("Browse for a folder to automatically attempt bulk replacement of all the file references", 1697);
        return;
      }
      else if (tipControl == MissingImagesDlg.TipControls.CopyAll)
      {
        normalOne = Localization.LocalizeString("Copy all the file names to the clipboard", 1700);
        return;
      }
      else if (tipControl == MissingImagesDlg.TipControls.SaveAs)
      {
        normalOne = Localization.LocalizeString("Save all the file names to a text file", 1701);
        return;
      }
    }

  }
}
