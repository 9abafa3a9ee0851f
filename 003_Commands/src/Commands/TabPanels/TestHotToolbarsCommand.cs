/*
 * A hidden test command that watches the folders of every cached .rui file and reloads a file into
 * the cache when it is written. The first run creates the watchers, reloads every .rui file they
 * can see and listens for a "Relink" event, which rebuilds the watchers. Later runs only force a
 * reload. Watchers is static, so the watchers outlive any single run.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Internal.Queues;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.IO;
using RHC = Rhino.Commands;
using System;
using System.Collections.Generic;
using System.IO;

namespace Commands.Commands.TabPanels
{
    [RHC.CommandStyleAttribute(RHC.Style.Hidden)]
    public class TestHotToolbarsCommand : RHC.Command
    {
        public TestHotToolbarsCommand() { }

        /// <summary>
        /// One watcher per distinct folder, filtered to "*.rui" and to last-write changes.
        /// </summary>
        private static List<FileSystemWatcher> Watchers { get; } = new();

        public override string EnglishName => "TestHotToolbars";

        protected override RHC.Result RunCommand(RhinoDoc doc, RunMode runMode)
        {
            // Once watchers exist, the command only reloads all watched files, returns Cancel, and
            // does not register the listener again.
            if (Watchers.Count > 0)
            {
                ReloadFromWatchers();
                return Result.Cancel;
            } 
                

            CreateWatchers();
            ReloadFromWatchers();

            EventQueue.GlobalInstance.Listen<TestHotToolbarsCommand>("Relink", this, ReloadFilesEntirely);
            return Result.Success;
        }

        static void CreateWatchers()
        {
            // A set, so several cached files in the same folder share one watcher.
            var folderSet = new HashSet<string>();
            foreach(RuiFile file in RuiCache.GlobalInstance.Files)
            {
                folderSet.Add(Path.GetDirectoryName(file.FilePath));
            }

            foreach(string folder in folderSet)
            {
                FileSystemWatcher watcher = new(folder, "*.rui")
                {
                    EnableRaisingEvents = true,
                    NotifyFilter = NotifyFilters.LastWrite,
                };
                watcher.Changed += ReloadFiles;
                Watchers.Add(watcher);
            }
        }

        static void ReloadFromWatchers()
        {
            var filesReloaded = new HashSet<string>();

            foreach (FileSystemWatcher watcher in Watchers)
            {
                // Feeds each file to ReloadFiles as a synthetic Changed event. The set stops a
                // file from being reloaded twice when several watchers see it.
                foreach (var file in Directory.EnumerateFiles(watcher.Path, watcher.Filter))
                {
                    if (!filesReloaded.Contains(file))
                    {
                        filesReloaded.Add(file);
                        string fileName = Path.GetFileName(file);
                        string fileFolder = Path.GetDirectoryName(file);
                        ReloadFiles(null, new FileSystemEventArgs(WatcherChangeTypes.Changed, fileFolder, fileName));
                    }
                }
            }
        }

        /// <summary>
        /// Unhooks the old watchers before dropping them, then rebuilds them from the current cache
        /// contents and reloads.
        /// </summary>
        static void ReloadFilesEntirely(TestHotToolbarsCommand _)
        {
            foreach(var watcher in Watchers)
            {
                watcher.Changed -= ReloadFiles;
            }
            Watchers.Clear();
            CreateWatchers();
            ReloadFromWatchers();
        }

        static void ReloadFiles(object sender, FileSystemEventArgs e)
        {
            if (e.ChangeType != WatcherChangeTypes.Changed)
                return;

            // Only files already in the cache are reloaded. Other .rui files in a watched folder
            // are ignored.
            if (!RuiCache.GlobalInstance.TryGetRuiFile(e.FullPath, out RuiFile file))
                return;
            
            if (!RuiCache.GlobalInstance.TryRemoveRuiFile(file, false))
                return;


            // The old entry is removed before deserializing. On any failure the old file is put
            // back, so the cache is not left without the file.
            var result = AssembledSerialization.TryDeserialize(file.FilePath, out var newFile);
            if (result.IsSuccess && RuiCache.GlobalInstance.TryAddRuiFile(newFile))
            {
                // FileSystemWatcher raises events on a worker thread, so the sync is posted to the
                // UI thread.
                Eto.Forms.Application.Instance.AsyncInvoke(() => newFile.SyncRuiFile());
                EventQueue.GlobalInstance.Invoke("Reload");
                RhinoApp.WriteLine($"Reloaded {file.FilePath}!");
            }
            else
            {
                RuiCache.GlobalInstance.TryAddRuiFile(file);
                RhinoApp.WriteLine($"Could not reload {file.FilePath}!");
                RhinoApp.WriteLine("Errors :");
                foreach (var msg in result.Messages)
                    RhinoApp.WriteLine(msg.ToString());
            }
        }
    }
}
