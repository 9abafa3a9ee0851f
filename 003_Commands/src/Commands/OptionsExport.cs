/*
 * Exports application settings into a ZIP archive with the .rhsettings extension.
 * RunInternalCommand gets a destination from a save dialog or, when scripted, a typed string,
 * resets a temporary support folder, flushes the window layout and toolbar files to disk and asks
 * OptionsExportViewModel for copy instructions. CreateRhinoSettingsFile clones the cleaned data
 * directory into the temp folder, expands each instruction into per-file instructions copied
 * there, sorts them with OrderInstructions and writes each as a zip entry through AddFileToZip,
 * which uses ZipRecord to skip duplicate entry names.
 */
namespace Commands.Commands;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Internal;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.IO;
using ImportExportSettings;
using SaveFileDialog = Rhino.UI.Internal.FileDialogs.SaveFileDialog;

[CommandStyle(Style.ScriptRunner)]
public sealed class OptionsExportCommand : Command
{
	public override string EnglishName => LOC.COMMANDNAME("OptionsExport");

	protected override Result RunCommand(RhinoDoc doc, RunMode runMode) => RunInternalCommand(doc, runMode);

	static string Rhs => ".rhsettings";

	internal static Result RunInternalCommand(RhinoDoc doc, RunMode runMode)
	{
		// Used as the root whose prefix is swapped for the temp folder when building copy and
		// entry paths.
		var optionsDir = TransferSettingsUtilities.CleanedDataDirectory;

		var vm = new OptionsExportViewModel();

		if (runMode is RunMode.Interactive)
		{
			var filter = string.Format(Localization.LocalizeString("Rhino Options (*{0})|*{0}", 1757), Rhs);
			var fileDialog = new SaveFileDialog
			{
				FileName = Path.GetFileName(vm.PreviousFilePath),
				InitialDirectory = Path.GetDirectoryName(vm.PreviousFilePath),
				Filter = filter
			};
			if (fileDialog.ShowSaveDialog() is false)
			{
				return Result.Cancel;
			}
			// The chosen path goes back into the same view model property that seeded the dialog's
			// name and folder.
			vm.PreviousFilePath = fileDialog.FileName;
		}
		else
		{
			var command = new GetString();
			command.AcceptNothing(true);
			command.AcceptString(true);
			command.AcceptEnterWhenDone(true);
			command.SetCommandPrompt(Localization.LocalizeCommandOptionName("Filepath", 3152));
			GetResult result;
			while ((result = command.GetLiteralString()) is not (GetResult.String or GetResult.Nothing or GetResult.Cancel)) ;
			if (result is not GetResult.String)
			{
				return Result.Cancel;
			}
			vm.PreviousFilePath = command.StringResult();
		}

		// Catches an empty dialog name or an empty typed string.
		if (string.IsNullOrEmpty(vm.PreviousFilePath))
		{
			return Result.Cancel;
		}

		// Start with fresh directory
		try
		{
			// Delete allows us to also remove the folder from Windows Explorer
			Directory.Delete(TransferSettingsUtilities.TempSupportFolder, true);
		}
		catch
		{
			// no-op
		}

		// Failures here are ignored; CreateRhinoSettingsFile clears and refills this folder again
		// before zipping.
		try
		{
			Directory.CreateDirectory(TransferSettingsUtilities.TempSupportFolder);
		}
		catch
		{
			// no-op
		}

		// ensure we don't get caught up due to the panels being open
		SavePertinentSettingsBeforeExport(doc);

		// An empty instruction list cancels before any archive file is touched.
		var instructions = vm.GetCopyInstructions();

		if (instructions.Any() is false)
		{
			return Result.Cancel;
		}

		if (CreateRhinoSettingsFile(vm.PreviousFilePath, instructions, optionsDir) is false)
		{
			RhinoApp.WriteLine(Localization.LocalizeString("Export Settings Failed", 3150));
			return Result.Failure;
		}

		RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Exported settings successfully to {0}", 3151), vm.PreviousFilePath));

		return Result.Success;
	}

	public static void SavePertinentSettingsBeforeExport(RhinoDoc doc)
	{
		// Save the layout file as some Settings are also saved there
		WindowLayoutFile.WriteFile(doc);

		foreach (var ruiFile in RuiCache.GlobalInstance.Files)
		{
			var serializer = new RuiFileSerializer(ruiFile);
			// attempt to serialize the RUI file in-memory into the actual XML file
			// as we want to get panels up-to-date on disk for export
			serializer.TrySerialize();
		}
	}

	// exports the rhino settings in a ZIP file
	static bool CreateRhinoSettingsFile(string filePath, List<ICopyInstruction> instructions, string root)
	{
		try
		{
			// Create or overwrite settings file
			if (File.Exists(filePath))
			{
				// ZipArchiveMode.Create opens the path with FileMode.CreateNew, which throws on an
				// existing file, so an old export is removed first.
				File.Delete(filePath);
			}

			var temp = TransferSettingsUtilities.TempSupportFolder;

			TransferSettingsUtilities.TryDeleteDirectory(temp, out List<TransferSettingsUtilities.CopyError> _);

			TransferSettingsUtilities.CloneDirectories(TransferSettingsUtilities.CleanedDataDirectory, temp);

			// The archive is disposed, writing its central directory, when the try block ends;
			// every instruction is resolved before zipping, so all temp copies exist first.
			using var archive = ZipFile.Open(filePath, ZipArchiveMode.Create);
			var zip = new ZipRecord(archive);

			var resolved = new List<ICopyInstruction>();
			foreach (var instruction in instructions)
			{
				resolved.AddRange(ResolveInstructions(instruction, root, temp));
			}
			// External files go last and ties follow ordinal path order, which fixes which
			// same-named external file claims its entry.
			resolved.Sort(new OrderInstructions());

			foreach (var instruction in resolved)
			{
				AddFileToZip(zip, instruction, root, temp);
			}
		}
		catch (Exception ex)
		{
			TabPanelUtilities.DumpException(ex, true);
			return false;
		}
		return true;
	}

	/// <summary>
	/// A file resolves as is; a directory yields one instruction per file in all subfolders; a
	/// missing path survives only as a CreateOptionBundle, built at export time, and any other
	/// missing path gives an empty list.
	/// </summary>
	private static List<ICopyInstruction> ResolveInstructions(ICopyInstruction instruction, string root, string temp)
	{
		var list = new List<ICopyInstruction>();

		var path = instruction.Path;

		if (File.Exists(path))
		{
			list.Add(ResolveInstruction(instruction, root, temp));
		}
		else if (Directory.Exists(path))
		{
			foreach (var file in Directory.EnumerateFiles(path, "*.*", SearchOption.AllDirectories))
			{
				var isRuiFile = file.EndsWith(".rui");
				var isUiDirectory = file.StartsWith(Path.Combine(TransferSettingsUtilities.CleanedDataDirectory, "UI"));
				var isImportedRuiFileDirectory = Path.GetDirectoryName(file).EndsWith("imported_rui_files");
				ICopyInstruction newInstruction;
				// A .rui file outside the cleaned data UI folder and outside an imported_rui_files
				// folder becomes an ExternalFileCopy; everything else, such as a .rui under UI, is
				// a SimpleCopy.
				if (isRuiFile is false || isUiDirectory is true || isImportedRuiFileDirectory is true)
				{
					newInstruction = new SimpleCopy(file); // don't stress too much over this, just copy over the file
				}
				else
				{
					newInstruction = new ExternalFileCopy(file);
				}
				list.Add(ResolveInstruction(newInstruction, root, temp));
			}
		}
		else if (instruction is ImportExportSettings.LegacyOptionBundle.CreateOptionBundle) // create on export, no file copy
		{
			list.Add(ResolveInstruction(instruction, root, temp));
		}
		return list;
	}

	private static ICopyInstruction ResolveInstruction(ICopyInstruction instruction, string root, string temp)
	{
		// With root C:\Data and temp C:\Tmp, C:\Data\a\b.xml maps to C:\Tmp\a\b.xml; a path
		// outside root is left unchanged.
		var tempPath = instruction.Path.Replace(root, temp);
		// External files and option bundles are not copied here; a failed copy of any other file
		// is only logged and the instruction still resolves to tempPath.
		if (instruction is not ExternalFileCopy
			&& instruction is not ImportExportSettings.LegacyOptionBundle.CreateOptionBundle
			&& TransferSettingsUtilities.ForceCopy(instruction.Path, tempPath, out var _) is false)
		{
			RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Could not add {0} to settings file", 3651), instruction.Path));
		}
		instruction.Resolve(tempPath);
		return instruction;
	}

	private class ZipRecord
	{
		public ZipRecord(ZipArchive archive)
		{
			Archive = archive;
			AddedFiles = new HashSet<string>();
		}

		public ZipArchive Archive { get; }
		public HashSet<string> AddedFiles { get; }

		internal bool ContainsEntry(string relPath)
		{
			// An empty name counts as present, so no nameless entry is ever added.
			if (string.IsNullOrEmpty(relPath)) return true;
			return AddedFiles.Contains(relPath);
		}
	}

	static void AddFileToZip(ZipRecord zip, ICopyInstruction instruction, string root, string temp)
	{
		// Don't erase the actual files
		string fullPath = instruction.Path.Replace(root, temp);
		// With temp C:\Tmp, C:\Tmp\UI\x.rui becomes \UI\x.rui, then /UI/x.rui, then UI/x.rui once
		// the leading slash is trimmed; an external C:\Other\a.rui becomes external/a.rui, so of
		// two external files sharing a name only the first is kept.
		string relPath = fullPath;
		if (instruction is ExternalFileCopy)
		{
			relPath = Path.Combine("external", Path.GetFileName(fullPath));
		}
		relPath = relPath.Replace(temp, "").Replace("\\", "/");
		if (string.IsNullOrEmpty(relPath))
		{
			return;
		}
		if (relPath[0] == '/')
		{
			relPath = relPath.Substring(1);
		}

		if (zip.ContainsEntry(relPath)) return;

		zip.AddedFiles.Add(relPath);

		// Reads from fullPath: the temp copy for most files, or the file's own location for an
		// external file lying outside root.
		_ = zip.Archive.CreateEntryFromFile(fullPath, relPath);

	}
}

// Comparer that keeps External files LAST.
internal class OrderInstructions : IComparer<ICopyInstruction>
{
	/// <summary>
	/// Orders by Rank first, then by ordinal path when ranks tie.
	/// </summary>
	public int Compare(ICopyInstruction x, ICopyInstruction y)
	{
		int rank = Rank(x).CompareTo(Rank(y));
		if (rank != 0) return rank;
		return string.CompareOrdinal(x.Path, y.Path); // stable-ish secondary sort
	}

	/// <summary>
	/// Ranks ExternalFileCopy 2, SimpleCopy 1 and every other instruction 0, so the ascending sort
	/// puts other instructions first and external files last.
	/// </summary>
	static int Rank(ICopyInstruction instruction)
		=> instruction is ExternalFileCopy ? 2 : instruction is SimpleCopy ? 1 : 0;
}
