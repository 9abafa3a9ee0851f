using System.IO;

namespace Commands.Commands.ImportExportSettings;

internal partial class CustomToolbarsOptionBundle
{
    public partial class CustomToolbarOptionBundle
    {
        /// <summary>
        /// One custom toolbar file, listed by its file name with its full path as the tooltip.
        /// </summary>
        public CustomToolbarOptionBundle(string filePath) : base(Path.GetFileName(filePath), true, filePath)
        {
            FilePath = filePath;
        }
    }
}
