/*
 * Describes this plugin assembly to Grasshopper by overriding GH_AssemblyInfo properties, each
 * returning a fixed value such as its name, description, icon and identifier.
 */
using Grasshopper.Kernel;
using System;
using System.Drawing;

namespace CurveComponents
{
    public class CurveComponentsInfo : GH_AssemblyInfo
    {
        public override string Description => "Provides components for curve creation, manipulation and analysis";
        /// <summary>
        /// Reads the bitmap from the project's generated resources class.
        /// </summary>
        public override Bitmap Icon => Properties.Resources.CurveComponentLibrary;
        public override GH_LibraryLicense License => (GH_LibraryLicense)7;
        public override string Name => "Curve Components";
        public override string Version => "1.0.0.0";
        /// <summary>
        /// Each call parses the same literal, so the identifier stays constant between calls and
        /// sessions.
        /// </summary>
        public override Guid Id => new Guid("{A36F8C3F-A2DA-46a5-85B4-D0F6CAA50E89}");
        public override string AuthorName
        {
            get
            {
                return "Example Software Associates";
            }
        }
        public override string AuthorContact
        {
            get
            {
                return "http://www.software-vendor.example";
            }
        }
    }
}
