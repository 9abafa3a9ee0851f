/*
 * Creates a system information text file and exports it as a single copy instruction. CreateFile
 * must run before GetInstructions, because the copy uses whatever InfoPath holds at that moment.
 */
using System.Collections.Generic;
using System.IO;
using Rhino;

namespace Commands.Commands.ImportExportSettings
{
    internal class SystemInfoOptionBundle : OptionBundle
    {
        public string InfoPath { get; private set; } = string.Empty;

        public SystemInfoOptionBundle() : base("System Info", false, "System Info, useful for support") { }

        /// <summary>
        /// Uses a fixed estimate of 15 × 1024 = 15,360 bytes rather than a measured size.
        /// </summary>
        protected override void CalculateSize() => PrivateApproxSizeInBytes = 15L * 1024; // 15 KB

        public void CreateFile()
        {
            // Runs the scripted -SystemInfo command to write a fixed file name in the data folder;
            // InfoPath is set only if that file then exists, otherwise it is emptied.
            string filePath = Path.Combine(ApplicationSettings.FileSettings.GetDataFolder(true), "systeminfo.txt");
            RhinoApp.RunScript($"-SystemInfo F=\"{filePath}\" _enter", false);
            InfoPath = File.Exists(filePath) ? filePath : "";
        }

        public override List<ICopyInstruction> GetInstructions() => new List<ICopyInstruction>(1) { new SimpleCopy(InfoPath) };
    }
}
