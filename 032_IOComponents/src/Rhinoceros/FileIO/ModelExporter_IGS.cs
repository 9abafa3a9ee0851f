/*
 * Exports a Rhino document as an IGES file. Units IGES cannot take are converted first, then the
 * unit and scale are written into the inherited options before the base exporter does the write.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace IOComponents.Rhinoceros.FileIO
{
    /// <summary>
    /// Provides methods to export the current document as a single IGES file.
    /// </summary>
    internal sealed class ModelExporter_IGS : ModelExporter_XXX
    {
        public ModelExporter_IGS(Rhino.FileIO.FileIgsWriteOptions options = null) :
            base("IGES", options?.ToDictionary(),
                             ".igs", ".iges")
        { }

        public override bool Export(global::Rhino.RhinoDoc document, string filePath)
        {
            if (!SupportedUnits.Contains(document.ModelUnitSystem))
            {
                // The current units are mapped to one of SupportedUnits, falling back to
                // millimeters when no match is returned, and the true flag scales the geometry to
                // the new unit.
                document.AdjustModelUnitSystem(document.ModelUnits.ToUnitSystem(out _, SupportedUnits).GetValueOrDefault(global::Rhino.UnitSystem.Millimeters), true);
                document.AdjustPageUnitSystem(document.ModelUnits.ToUnitSystem(out _, SupportedUnits).GetValueOrDefault(global::Rhino.UnitSystem.Millimeters), true);
            }

            // This is read after any adjustment, so the written code matches the document's
            // current model unit system.
            Options["Units"] = (int)document.ModelUnitSystem;
            // The geometry already sits in the target unit, so no further scaling is applied.
            Options["Scale"] = 1.0;

            return base.Export(document, filePath);
        }

        /// <summary>
        /// Used both for the membership test and as the candidate list for unit mapping.
        /// </summary>
        static readonly SortedSet<global::Rhino.UnitSystem> SupportedUnits = new SortedSet<global::Rhino.UnitSystem>
            {
                global::Rhino.UnitSystem.Microns,
                global::Rhino.UnitSystem.Millimeters,
                global::Rhino.UnitSystem.Centimeters,
                global::Rhino.UnitSystem.Meters,
                global::Rhino.UnitSystem.Kilometers,
                global::Rhino.UnitSystem.Microinches,
                global::Rhino.UnitSystem.Mils,
                global::Rhino.UnitSystem.Inches,
                global::Rhino.UnitSystem.Feet,
                global::Rhino.UnitSystem.Miles,
            };
    }
}
