/*
 * Supplies Grasshopper with descriptive metadata for this plug-in assembly through read-only
 * property overrides: a description, icon, license, name, version, identifier and author details.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;

namespace FieldComponents
{
    public class FieldComponentsInfo : GH_AssemblyInfo
    {
        public override string Description => "Provides components for field creation and analysis";
        public override Bitmap Icon => Properties.Resources.MergeField_24x24;
        public override GH_LibraryLicense License => (GH_LibraryLicense)7;
        public override string Name => "Field Components";
        public override string Version => "1.0.0.0";
        /// <summary>
        /// A new Guid is built on each read, but always from the same fixed text, so the assembly
        /// identifier never changes between calls.
        /// </summary>
        public override Guid Id => new Guid("{933181DF-1C9E-4c8f-8D8A-1840D5E7E061}");
        public override string AuthorName => "Northwind Design Tools";
        public override string AuthorContact => "http://www.northwind-design.example";
    }
}
