/*
 * Shows the document's linked block definitions in the missing-assets tree and acts on the rows
 * the user selects. DisplayDataInternal fills the tree's DataStore. In each row, Tag holds the
 * block definition Guid and Name holds a file path, and the other members read these back. Usage
 * lists visible, undeleted instances of the selected definitions. Replace relinks the selected
 * definitions to one picked file, bulk replace searches a picked folder tree for each file name,
 * Gather copies the found source files into a folder and relinks to the copies, and Remove deletes
 * definitions. Replace, bulk replace, Gather and Remove each wrap their edits in one undo record,
 * and bulk replace stops between items once OnEscapeKeyPressed has set a flag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Command = Rhino.Commands.Command;
using Rhino.UI;
using Eto.Forms;
using System.IO;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Runtime.InteropWrappers;
using Rhino.Input;
using Rhino.UI.Controls;
using Rhino.Render;

namespace Commands.Commands.MissingAssets
{
  [System.Runtime.InteropServices.Guid("FF93DFDD-C080-45CC-B89F-CB88F741EC2E")]
  public class BlocksPage : MissingAssetsPage
  {
    /// <summary>
    /// Set by OnEscapeKeyPressed and checked between items in bulk replace. It is cleared when a
    /// bulk replace begins.
    /// </summary>
    private bool m_keyEscapePressed;

    public override PageType Type => PageType.Blocks;

    public override string Title => Localization.LocalizeString("Blocks", 3309);

    /// <summary>
    /// Acquires the data for this page.
    /// </summary>
    protected override void DisplayDataInternal(bool onlyMissing)
    {
      // onlyMissing is passed through unchanged, so which definitions end up as rows is decided
      // inside MissingAssetsUtilities, not here.
      TreeGridViewControl.DataStore = MissingAssetsUtilities.MissingBlockDefinitions(RhinoDocument, onlyMissing, TreeGridViewControl, true);
    }

    /// <summary>
    /// Determines whether the file exists.
    /// </summary>
    public override bool ExistsInDocument(AssetListTreeGridItem item)
    {
      // A null row or an empty Name counts as not existing, and the file system is not touched.
      if (item == null || string.IsNullOrEmpty(item.Name))
        return false;

      // Name holds a file path on this page, so existence means the file is on disk; File.Exists
      // resolves a relative path against the process working directory.
      return File.Exists(item.Name);
    }

    /// <summary>
    /// Gets the Rhino objects that are using the selected assets.
    /// </summary>
    public override List<Tuple<string, string>> Usage
    {
      get
      {
        List<Tuple<string, string>> usage = new List<Tuple<string, string>>();

        var doc = RhinoDocument;
        if (doc == null)
          return usage;

        var selected_items = TreeGridViewControl.SelectedItems;
        // With no selection the getter returns an empty list rather than null, so callers can
        // always enumerate the result.
        if (selected_items == null || selected_items.Count() == 0)
          return usage;

        List<Guid> selectedBlockDefinitions = new List<Guid>();

        // Span the selected items.
        selected_items.ToList().ForEach(item =>
        {
          // Rows whose Tag is not a Guid are skipped without error, which can leave the id list
          // empty.
          if (item is AssetListTreeGridItem asset_item)
          {
            // The tag holds the block definition id.
            if (asset_item.Tag is Guid block_id)
              selectedBlockDefinitions.Add(block_id);
          }
        });

        if (selectedBlockDefinitions.Count == 0)
          return usage;

        foreach (Guid selected in selectedBlockDefinitions)
        {
          // Get the block instances that match that block instance id.
          var block_def = doc.InstanceDefinitions.FindId(selected);

          if (block_def != null)
          {
            // Deleted definitions are skipped before their references are requested.
            if (!block_def.IsDeleted)
            {
              var block_instances = block_def.GetReferences(1);

              foreach (var block_instance in block_instances)
              {
                if (block_instance != null)
                {
                  // Deleted or hidden instances are left out; Edit refuses the same cases, so
                  // every listed entry can be opened from Edit.
                  if (!block_instance.IsDeleted && block_instance.Visible)
                  {
                    var name = block_instance.Name;
                    // An instance without a name is shown as "unnamed [id]" so the row is still
                    // identifiable and unique.
                    if (string.IsNullOrEmpty(name))
                      name = $"unnamed [{block_instance.Id}]";

                    // Item2 is the instance id as a string; Edit parses it back with Guid.Parse.
                    usage.Add(new Tuple<string, string>(name, block_instance.Id.ToString()));
                  }
                }
              }
            }
          }
        }

        return usage;
      }
    }

    public override void OnEscapeKeyPressed()
    {
      // Only the private bulk replace loop reads this flag. It is checked before each item, so the
      // item in progress still finishes.
      m_keyEscapePressed = true;
    }

    #region Replace

    /// <summary>
    /// Bulk replace all the elements of the given collection.
    /// </summary>
    private bool ReplaceBulk(out int numReplaced, out int numRecovered, out bool typeChanged, IEnumerable<ITreeGridItem> treeItems)
    {
      // numRecovered and typeChanged are never changed from these defaults. Only successful
      // ModifySourceArchive calls raise numReplaced.
      numReplaced = 0;
      typeChanged = false;
      numRecovered = 0;

      // Store the replacements.
      var doc = RhinoDocument;
      if (doc == null)
        return false;

      // The method returns false when nothing was attempted (no document, no items, or the dialog
      // cancelled), and true otherwise, even when zero definitions were replaced.
      if (treeItems == null || treeItems.Count() <= 0)
        return false;

      SelectFolderDialog fileDialog = new SelectFolderDialog { Directory = doc.Path };

      DialogResult result = fileDialog.ShowDialog(RhinoEtoApp.MainWindow);
      // Cancelling, or choosing a folder that no longer exists, returns before any undo record is
      // opened.
      if (DialogResult.Ok != result || !Directory.Exists(fileDialog.Directory))
        return false;

      // The flag is reset only after the folder is chosen, so an Escape from an earlier run cannot
      // abort this one.
      m_keyEscapePressed = false;

      // All relinks from one run form a single undo step.
      using (var undo = new RhinoDocUndoRecord(doc, Localization.LocalizeString("Replace block definition(s)", 3310)))
      {
        foreach (var element in treeItems)
        {
          // Stop when ESC was pressed.
          if (m_keyEscapePressed)
            break;

          if (element is AssetListTreeGridItem item)
          {
            var definition = doc.InstanceDefinitions.FindId((Guid)item.Tag);
            if (definition != null)
            {
              // Only linked-and-embedded definitions that are not references qualify;
              // embedded-only definitions, for example, are left alone.
              if (!definition.IsDeleted && definition.UpdateType == InstanceDefinitionUpdateType.LinkedAndEmbedded && !definition.IsReference)
              {
                // Only the file name is kept, so a stored source archive of "old/part.3dm" is
                // searched for as "part.3dm" anywhere under the chosen folder.
                string source_archive = Path.GetFileName(definition.SourceArchive);

                if (!string.IsNullOrEmpty(source_archive))
                {
                  // Search source archive in the sub-directories of given directory
                  string[] files;
                  try
                  {
                    // The search is recursive. If it throws, for example on a folder that cannot
                    // be read, only this item is skipped and the loop continues.
                    files = Directory.GetFiles(fileDialog.Directory, source_archive, SearchOption.AllDirectories);
                  }
                  catch (Exception) { continue; }

                  if (files.Count() > 0)
                  {
                    try
                    {
                      // The first match is used. Directory.GetFiles does not promise an order, so
                      // when several folders hold the same name, the copy that gets picked can
                      // vary.
                      using (FileReference file_model = FileReference.CreateFromFullPath(files[0]))
                      {
                        // A false return or an exception leaves the count unchanged, and the loop
                        // goes on to the next item.
                        if (doc.InstanceDefinitions.ModifySourceArchive(definition.Index, file_model, InstanceDefinitionUpdateType.LinkedAndEmbedded, true))
                          numReplaced++;
                      }
                    }
                    catch (Exception) { }
                  }
                }
              }
            }
          }
        }
      }

      return true;
    }

    /// <summary>
    /// Replaces all the selected items
    /// </summary>  
    public override void Replace()
    {
      var doc = RhinoDocument;
      if (doc == null)
        return;

      // Both the control and its selection may be null here; either case, or an empty selection,
      // returns without prompting.
      var selectedItems = TreeGridViewControl?.SelectedItems?.Cast<ITreeGridItem>();
      if (selectedItems == null || selectedItems.Count() <= 0)
        return;

      var path = Path.GetDirectoryName(doc.Path);
      if (selectedItems.First() is AssetListTreeGridItem item)
      {
        var definition = doc.InstanceDefinitions.FindId((Guid)item.Tag);
        if (definition != null)
        {
          if (!definition.IsDeleted && definition.UpdateType == InstanceDefinitionUpdateType.LinkedAndEmbedded && !definition.IsReference)
          {
            string source_archive = definition.SourceArchive;

            if (!string.IsNullOrEmpty(source_archive))
            {
              string source_path = Path.GetDirectoryName(source_archive);
              bool directory_exists = Directory.Exists(source_path);
            }
          }
        }
      }

      // Get file name.
      string file_to = Rhino.Input.RhinoGet.GetFileName(Rhino.Input.Custom.GetFileNameMode.Import, string.Empty, Localization.LocalizeString("Select Source Archive", 3311), RhinoEtoApp.MainWindow);

      // Verify pressed ESC.
      if (string.IsNullOrWhiteSpace(file_to) || !File.Exists(file_to))
        return;
      // Reaching this point requires a picked file that exists on disk; cancelling the file prompt
      // yields an empty name and returns above.
      using (var undo = new RhinoDocUndoRecord(doc, Localization.LocalizeString("Replace block definition(s)", 3312)))
      {
        foreach (var element in selectedItems)
        {
          // The one picked file is applied to every selected definition that qualifies, and each
          // relink is part of the single undo step.
          if (element is AssetListTreeGridItem itemm)
          {
            var definition = doc.InstanceDefinitions.FindId((Guid)itemm.Tag);
            if (definition != null)
            {
              if (!definition.IsDeleted && definition.UpdateType == InstanceDefinitionUpdateType.LinkedAndEmbedded && !definition.IsReference)
              {
                using (FileReference file_model = FileReference.CreateFromFullPath(file_to))
                {
                  // Unlike bulk replace, this path counts nothing and ignores the result of
                  // ModifySourceArchive.
                  doc.InstanceDefinitions.ModifySourceArchive(definition.Index, file_model, InstanceDefinitionUpdateType.LinkedAndEmbedded, true);
                }
              }
            }
          }
        }
      }
    }

    public override bool ReplaceBulk(out int numReplaced, out int numRecovered, out bool typeChanged)
    {
      numReplaced = 0;
      typeChanged = false;
      numRecovered = 0;

      // Extract the assets selected.
      var treeItems = TreeGridViewControl?.DataStore as TreeGridItemCollection;
      // Bulk replace works on every top-level row in the DataStore, not just the selection. Child
      // rows inside those items are not visited.
      if (treeItems == null || treeItems.Count <= 0)
        return false;

      return ReplaceBulk(out numReplaced, out numRecovered, out typeChanged, treeItems.AsEnumerable());
    }

    #endregion

    /// <summary>
    /// Removes the selected items from the document.
    /// </summary>
    public override bool Remove()
    {
      var doc = RhinoDocument;
      if (doc == null)
        return false;

      var selected_items = TreeGridViewControl.SelectedItems;
      // Remove returns false without opening an undo record when there is nothing selected.
      if (selected_items.Count() <= 0)
        return false;

      // fails collects the Guid of every selected row whose Tag is a Guid; it is the list handed
      // to the native delete call.
      SimpleArrayGuid fails = new SimpleArrayGuid();

      foreach (AssetListTreeGridItem item in selected_items.Cast<AssetListTreeGridItem>())
      {
        object tag = item.Tag;

        // The tag holds the block definition id.
        if (tag is System.Guid)
        {
          var block_id = (Guid)item.Tag;
          fails.Append(block_id);
        }
      }

      // When no Guid was found, false is returned without opening an undo record.
      if (fails.Count <= 0)
        return false;

      using (var undo = new RhinoDocUndoRecord(doc, Localization.LocalizeString("Delete block definition(s)", 3313)))
      {
        // The result of the native delete becomes Remove's result; the undo record is disposed
        // after the return value is computed.
        return UnsafeNativeMethods.RhinoDeleteBlockDefinitions(doc.RuntimeSerialNumber, fails.ConstPointer(), true, false);
      }
    }

    /// <summary>
    /// Attempts to gather the assets
    /// </summary>
    public override bool Gather(out int numReplaced)
    {
      // numReplaced counts definitions relinked to a copied file. The method returns true whenever
      // the folder dialog was accepted, even if nothing was copied.
      numReplaced = 0;

      var doc = RhinoDocument;
      if (doc == null)
        return false;

      var selected_items = TreeGridViewControl.SelectedItems;
      if (selected_items == null || selected_items.Count() <= 0)
        return false;


      SelectFolderDialog fileDialog = new SelectFolderDialog { Directory = doc.Path };

      DialogResult result = fileDialog.ShowDialog(RhinoEtoApp.MainWindow);
      if (DialogResult.Ok != result || !Directory.Exists(fileDialog.Directory))
        return false;

      using (var undo = new RhinoDocUndoRecord(doc, Localization.LocalizeString("Replace block definition(s)", 3314)))
      {
        foreach (object element in selected_items)
        {
          if (element is AssetListTreeGridItem item)
          {
            // Name is the stored file path for the definition; rows with no path are skipped
            // before the definition lookup.
            string file_path = item.Name;
            if (!string.IsNullOrEmpty(file_path))
            {
              var definition = doc.InstanceDefinitions.FindId((Guid)item.Tag);
              if (definition != null)
              {
                if (!definition.IsDeleted && definition.UpdateType == InstanceDefinitionUpdateType.LinkedAndEmbedded && !definition.IsReference)
                {
                  string file_name = Path.GetFileName(item.Name);

                  // The copy keeps only the file name, so a stored "a/b/part.3dm" becomes
                  // "part.3dm" in the chosen folder.
                  string output = Path.Combine(fileDialog.Directory, file_name);

                  try
                  {
                    // FindFile is asked to locate the stored path for this document; only a result
                    // that exists on disk is copied.
                    string file_in_path = Rhino.Render.Utilities.FindFile(doc, file_path);

                    if (!string.IsNullOrEmpty(file_in_path) && File.Exists(file_in_path))
                    {
                      // Overwrite is on, so when two selected rows share a file name, the later
                      // copy replaces the earlier one and both definitions point at it.
                      File.Copy(file_in_path, output, true);

                      // The definition is relinked to the new copy, so afterwards it refers to the
                      // chosen folder rather than the original location. A failed copy or relink
                      // is caught and skips only this item.
                      using (FileReference file_model = FileReference.CreateFromFullPath(output))
                      {
                        if (doc.InstanceDefinitions.ModifySourceArchive(definition.Index, file_model, InstanceDefinitionUpdateType.LinkedAndEmbedded, true))
                          numReplaced++;
                      }
                    }
                  }
                  catch (Exception) { }
                }
              }
            }
          }
        }
      }

      return true;
    }

    public override bool Edit(Tuple<string, string> item)
    {
      var doc = RhinoDocument;
      if (doc == null)
        return false;

      // Item2 is expected to be an id string as produced by Usage; Guid.Parse throws if it is not
      // a Guid.
      var id = Guid.Parse(item.Item2);
      if (Guid.Empty == id)
        return false;

      var obj = doc.Objects.Find(id);
      if (obj == null)
        return false;

      // Deleted or hidden objects are refused, matching the filter Usage applies.
      if (obj.IsDeleted || !obj.Visible)
        return false;

      // The instance is made the only selected object before the command runs; the leading dash
      // runs the scripted form of the command without its dialog.
      doc.Objects.UnselectAll();
      doc.Objects.Select(id); 

      return Rhino.RhinoApp.RunScript("-_BlockEdit _Open", false);
    }

    public override void TipText(MissingImagesDlg.TipControls tipControl, out string normalOne, out string normalMany)
    {
      normalOne = "";
      normalMany = "";

      // Every case except SearchOnline sets normalOne, while normalMany is set only for Remove,
      // Replace and Gather; any other control gets empty strings.
      switch (tipControl)
      {
        case MissingImagesDlg.TipControls.Remove:
          {
            normalOne = Localization.LocalizeString("Delete the selected block definition", 3315);
            normalMany = Localization.LocalizeString("Delete the selected block definitions", 3316);
          }
          break;

        case MissingImagesDlg.TipControls.Replace:
          {
            normalOne = Localization.LocalizeString("Browse for a file to replace the selected block definitions", 3317);
            normalMany = Localization.LocalizeString("Browse for files to replace the selected block definitions", 3318);
          }
          break;

        case MissingImagesDlg.TipControls.Gather:
          {
            normalOne = Localization.LocalizeString("Copy the selected file to a folder and update any linked block definition that reference that file", 3305);
            normalMany = Localization.LocalizeString("Copy all the selected files to a folder and update any linked  block definition that reference those files", 3334);
          }
          break;

        case MissingImagesDlg.TipControls.SearchOnline:
          break;

        case MissingImagesDlg.TipControls.EditContent:
          {
            normalOne = Localization.LocalizeString("Edit the selected block definition", 3319);
          }
          break;

        case MissingImagesDlg.TipControls.ReplaceBulk:
          {
            normalOne = Localization.LocalizeString("Browse for a folder to automatically attempt bulk replacement of all the block definitions", 3320);
          }
          break;

        case MissingImagesDlg.TipControls.CopyAll:
          {
            normalOne = Localization.LocalizeString("Copy all the block definition names to the clipboard", 3321);
          }
          break;

        case MissingImagesDlg.TipControls.SaveAs:
          {
            normalOne = Localization.LocalizeString("Save all the block definition names to a text file", 3322);
          }
          break;
      }
    }
  }
}
