using System;
using System.IO;
using System.IO.Compression;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.UI;

namespace Commands.Commands.Developer
{
  public class BlockDefinitionsPackLinkedBlocksCommand : Rhino.Commands.Command
  {
    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("ExportLinkedBlocks"); }
    }

    /// <summary>
    /// Every early exit returns Success, including no linked blocks, a cancelled file prompt and a
    /// caught exception.
    /// </summary>
    protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
    {
      //Is there any linked blocks in the current document
      if (!HasLinkedBlocks(doc))
      {
        RhinoApp.WriteLine(Localization.LocalizeString(@"There are no linked block definitions in the current document.", 2573));
        return Result.Success;
      }

      //Get zip file name to export linked block definitions to
      string filename = String.Empty;
      if (!GetZipFileName(mode, out filename))
        return Result.Success;

      //Create temporary directory to copy the linked block definition parent file to
      string destinationDirectory = Path.Combine(Path.GetTempPath() + @"ExportLinkedBlocks", Guid.NewGuid().ToString());
      try
      {
        if (!Directory.Exists(destinationDirectory))
          Directory.CreateDirectory(destinationDirectory);

        //Copy any linked block definition archive file to temporary directory
        foreach (Rhino.DocObjects.InstanceDefinition instanceDefinition in doc.InstanceDefinitions)
        {
          //Only get parent file when block definition is linked
          string sourceArchive = "";
          // Only Linked and LinkedAndEmbedded definitions have a source file worth packing; other
          // update types leave the path empty and are skipped.
          if (instanceDefinition.UpdateType == Rhino.DocObjects.InstanceDefinitionUpdateType.Linked || instanceDefinition.UpdateType == Rhino.DocObjects.InstanceDefinitionUpdateType.LinkedAndEmbedded)
            sourceArchive = instanceDefinition.SourceArchive;

          if (String.IsNullOrEmpty(sourceArchive))
            continue;

          //Copy linked block definition parent file to temporary directory
          if (File.Exists(sourceArchive))
          {
            // Files are stored flat by name, so two linked sources with the same file name in
            // different folders overwrite each other and only the last copied survives.
            string fileInPackage = Path.GetFileName(sourceArchive);
            if (string.IsNullOrEmpty(fileInPackage))
              continue;

            string destinationFile = Path.Combine(destinationDirectory, fileInPackage);
            File.Copy(sourceArchive, destinationFile, true);
          }
        }

        //Zip the future zip Rhino document
        string zipFileName = Path.Combine(Path.GetTempPath() + @"ExportLinkedBlocks", Guid.NewGuid().ToString()) + ".zip";
        // The final false stores entries without the GUID folder name as a root, so files sit at
        // the top of the archive.
        ZipFile.CreateFromDirectory(destinationDirectory, zipFileName, CompressionLevel.Optimal, false);

        //Move the zip file to the location chosen by the user
        if (File.Exists(zipFileName))
        {
          // Overwrites an existing target; temporary files are removed only after this copy
          // succeeds.
          File.Copy(zipFileName, filename, true);

          //Delete temporary directory and zip file.
          Directory.Delete(destinationDirectory, true);
          File.Delete(zipFileName);

          //Print success message
          RhinoApp.WriteLine(Localization.LocalizeString(@"Linked block definitions successfully exported.", 2574));
        }
      }
      catch (Exception ex)
      {
        //Exception occured! Report it
        HostUtils.DebugString(@"Exception caught during ExportLinkedBlocks");
        // Errors are reported but not rethrown.
        HostUtils.ExceptionReport(ex);
      }

      return Result.Success;
    }

    /// <summary>
    /// Returns false for cancel, an empty name or a typed path whose folder does not exist; on true
    /// the name always ends in ".zip".
    /// </summary>
    private bool GetZipFileName(RunMode mode, out string fileName)
    {
      fileName = string.Empty;
      string filter = string.Empty;

      FileFilter exportFilter = new FileFilter(Localization.LocalizeString(@"Linked Block Definitions", 2575), new[] { ".zip" });
      if (mode == RunMode.Interactive)
      {
        //Show the save dialog
        SaveFileDialog saveDlg = new SaveFileDialog();
        saveDlg.Title = Localization.LocalizeString(@"Export Linked Block Definitions", 2576);
        saveDlg.Filters.Add(exportFilter);
        saveDlg.CurrentFilter = exportFilter;
        if (DialogResult.Ok != saveDlg.ShowDialog(RhinoEtoApp.MainWindow))
          return false;

        filter = saveDlg.FileName;
      }
      else
      {
        GetString getStr = new GetString();
        getStr.SetCommandPrompt(Localization.LocalizeString(@"Save file name", 2609));
        getStr.AddOption(Localization.LocalizeCommandOptionName(@"Browse", 2611));
        var rc = getStr.Get();
        if (Rhino.Input.GetResult.Option == rc)
        {
          SaveFileDialog saveDlg = new SaveFileDialog();
          saveDlg.Title = Localization.LocalizeString(@"Export Linked Block Definitions", 2576);
          saveDlg.Filters.Add(exportFilter);
          saveDlg.CurrentFilter = exportFilter;
          if (DialogResult.Ok != saveDlg.ShowDialog(RhinoEtoApp.MainWindow))
            return false;

          filter = saveDlg.FileName;
        }
        else if (Rhino.Input.GetResult.String == rc)
        {
          string result = getStr.StringResult();
          // Only the folder is checked; the file itself may or may not exist yet.
          if (!System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(result)))
          {
            RhinoApp.WriteLine(Localization.LocalizeString(@"Directory """ + result + @""" does not exist", 2610));
            return false;
          }

          filter = result;
        }
        else
          return false;
      }

      // Trimming comes before the empty check, so whitespace-only input counts as cancel.
      filter = filter.Trim();
      if (string.IsNullOrEmpty(filter))
        return false;

      //Add the xxx Files (*.zip) filter type to the filename is the filter does not exist
      if (string.Compare(Path.GetExtension(filter), @".zip") != 0)
        filter += @".zip";

      fileName = filter;
      return true;
    }

    /// <summary>
    /// True only if at least one linked definition's source file exists on disk, the same filter
    /// the export loop applies.
    /// </summary>
    bool HasLinkedBlocks(Rhino.RhinoDoc doc)
    {
      foreach (Rhino.DocObjects.InstanceDefinition instanceDefinition in doc.InstanceDefinitions)
      {
        //Only get parent file when block definition is linked
        string sourceArchive = "";
        if (instanceDefinition.UpdateType == Rhino.DocObjects.InstanceDefinitionUpdateType.Linked || instanceDefinition.UpdateType == Rhino.DocObjects.InstanceDefinitionUpdateType.LinkedAndEmbedded)
          sourceArchive = instanceDefinition.SourceArchive;

        if (String.IsNullOrEmpty(sourceArchive))
          continue;

        if (File.Exists(sourceArchive))
          return true;
      }

      return false;
    }
  }
}
