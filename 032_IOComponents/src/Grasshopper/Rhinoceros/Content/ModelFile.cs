using System;
using System.IO;
using System.Linq;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Render;
using Rhino;
using Rhino.Collections;
using Rhino.FileIO;
using Rhino.Geometry;

namespace Grasshopper.Rhinoceros.Content
{
    /// <summary>
    /// Provides access to information within Rhino model files.
    /// </summary>
    internal class ModelFile
    {
        /// <summary>
        /// Gets the unit system of the model file. 
        /// </summary>
        public UnitSystem ModelUnitSystem
        {
            get;

            private set;
        }

        /// <summary>
        /// Gets a <see cref="Point3d"/> structure representing the origin of the Rhino model.
        /// </summary>
        public Point3d ModelBasePoint
        {
            get;

            private set;
        }

        /// <summary>
        /// Set only when the file's model units are custom; otherwise stays null.
        /// </summary>
        string ModelCustomUnitName;
        /// <summary>
        /// NaN marks that no custom unit factor was read, so callers can tell it apart from a real
        /// meters-per-unit value.
        /// </summary>
        double ModelCustomUnitMetersPerUnit = double.NaN;

        /// <summary>
        /// Gets the file model units custom unit name and conversion
        /// factor if the units are Custom.
        /// </summary>
        /// <param name="modelUnits">Determines if this file's model units
        /// or page units should be queried.</param>
        /// <param name="customUnitName">Receives the custom file model
        /// units name.</param>
        /// <param name="metersPerCustomUnit">Receives the number of meters
        /// per custom file model unit unit conversion factor.</param>
        /// <returns>If the file model units are CustomUnitSystem, returns
        /// true if this file's custom units were found; otherwise, false. 
        /// Returns false if the file model units are not CustomUnitSystem.
        /// </returns>
        public bool GetCustomUnitSystem(bool modelUnits, out string customUnitName, out double metersPerCustomUnit)
        {
            // Page unit queries are not supported; only the model unit system is captured when the
            // file is read.
            if (!modelUnits)
            {
                throw new NotImplementedException();
            }

            customUnitName = ModelCustomUnitName;
            metersPerCustomUnit = ModelCustomUnitMetersPerUnit;
            // The out values are filled even when this returns false, so they may hold null and
            // NaN.
            return (ModelUnitSystem == UnitSystem.CustomUnitSystem);
        }

        /// <summary>
        /// Gets the objects contained in the model.
        /// </summary>
        public ModelObject[] Objects
        {
            get;

            private set;
        }

        /// <summary>
        /// Gets the layers contained in the model.
        /// </summary>
        public ModelLayer[ ] Layers
        {
            get;

            private set;
        }

        /// <summary>
        /// Gets the linetypes contained in the model.
        /// </summary>
        public ModelLinetype[] Linetypes
        {
            get;

            private set;
        }

        /// <summary>
        /// Gets the hatch patterns contained in the model.
        /// </summary>
        public ModelHatchPattern[] HatchPatterns
        {
            get;

            private set;
        }

        /// <summary>
        /// Gets the annotation styles contained in the model.
        /// </summary>
        public ModelAnnotationStyle[] AnnotationStyles
        {
            get;

            private set;
        }

        /// <summary>
        /// Gets the render materials contained in the model.
        /// </summary>
        public ModelRenderMaterial[ ] RenderMaterials
        {
            get;

            private set;
        }

        /// <summary>
        /// Gets the instance definitions contained in the model.
        /// </summary>
        public ModelInstanceDefinition[] InstanceDefinitions
        {
            get;

            private set;
        }

        /// <summary>
        /// The last date and time (in Coordinated Universal Time,
        /// UTC) that the file was written.
        /// </summary>
        public DateTime LastWriteTimeUtc;

        /// <summary>
        /// Builds the content while the document is open; callers must dispose the document only
        /// after this returns.
        /// </summary>
        static ModelFile From(RhinoDoc doc)
        {
            // Keeps the manifest lookups for this document apart from other open documents until
            // every table has been copied.
            using (ModelManifest.IsolatedScope(doc))
            {
                // OfType drops any entry that FromId did not turn into the expected wrapper type,
                // so each array may be shorter than its source table.
                var content = new ModelFile
                {
                    ModelUnitSystem = doc.ModelUnitSystem,
                    ModelBasePoint = doc.ModelBasepoint,
                    Layers = doc.Layers.Select(x => ModelContent.FromId(doc, x.Id)).OfType<ModelLayer>().ToArray(),
                    Linetypes = doc.Linetypes.Select(x => ModelContent.FromId(doc, x.Id)).OfType<ModelLinetype>().ToArray(),
                    HatchPatterns = doc.HatchPatterns.Select(x => ModelContent.FromId(doc, x.Id)).OfType<ModelHatchPattern>().ToArray(),
                    AnnotationStyles = doc.DimStyles.Select(x => ModelContent.FromId(doc, x.Id)).OfType<ModelAnnotationStyle>().ToArray(),
                    RenderMaterials = doc.RenderMaterials.Select(x => ModelContent.FromId(doc, x.Id)).OfType<ModelRenderMaterial>().ToArray(),
                    InstanceDefinitions = doc.InstanceDefinitions.Select(x => ModelContent.FromId(doc, x.Id)).OfType<ModelInstanceDefinition>().ToArray()
                };
                // Gathers model space objects, including hidden, locked and light objects, so the
                // file's content is listed whether or not it is visible.
                content.Objects = doc.Objects.GetObjectList(new Rhino.DocObjects.ObjectEnumeratorSettings
                {
                    SpaceFilter = Rhino.DocObjects.ActiveSpace.ModelSpace,
                    ObjectTypeFilter = ModelObject.ObjectTypeMask,
                    IncludeLights = true,
                    ActiveObjects = true,
                    HiddenObjects = true,
                    LockedObjects = true
                }).Where(x => x.Attributes.ViewportId == Guid.Empty).Select(x => ModelContent.FromId(doc, x.Id)).OfType<ModelObject>().ToArray();
                // Custom unit details are read last, and only for custom units; other unit systems
                // leave the name and factor at their defaults.
                if (content.ModelUnitSystem == UnitSystem.CustomUnitSystem)
                {
                    doc.GetCustomUnitSystem(true, out content.ModelCustomUnitName, out content.ModelCustomUnitMetersPerUnit);
                }

                return content;
            }
        }

        /// <summary>
        /// Reads all information contained within a Rhino model file.
        /// </summary>
        /// <param name="uri">The URI of the file to read.</param>
        /// <returns>A new model file, or null if the operation failed.</returns>
        public static ModelFile From(string uri)
        {
            // Stays null for every format other than DWG and DXF, and OpenHeadless then gets no
            // read options.
            ArchivableDictionary dictionary = null;
            // The extension test ignores case, so ".DWG" and ".Dxf" take this branch too.
            if (string.Equals(Path.GetExtension(uri), ".dwg", StringComparison.OrdinalIgnoreCase) || string.Equals(Path.GetExtension(uri), ".dxf", StringComparison.OrdinalIgnoreCase))
            {
                // Unset model and layout units leave the drawing's own units in place on import;
                // they are matched to the open document below.
                dictionary = new Rhino.FileIO.FileDwgReadOptions
                {
                    ModelUnits = UnitSystem.Unset,
                    LayoutUnits = UnitSystem.Unset
                }.ToDictionary();
            }
            using (RhinoDoc doc = RhinoDoc.OpenHeadless(uri, dictionary))
            {
                // A file that cannot be opened gives null here rather than an exception.
                if (doc == null)
                {
                    return null;
                }
                var activeDoc = Instances.ActiveRhinoDoc;
                if (activeDoc != null)
                {
                    // None and custom units have no fixed scale to convert to, so the file keeps
                    // its own units in those cases.
                    if (activeDoc.ModelUnitSystem != UnitSystem.None && activeDoc.ModelUnitSystem != UnitSystem.CustomUnitSystem)
                    {
                        // The true flag scales the geometry, so a 1 m line read into a millimetre
                        // document becomes 1000 mm long.
                        doc.AdjustModelUnitSystem(activeDoc.ModelUnitSystem, true);
                        // Tolerances are copied after the unit change so they are in the new
                        // units.
                        doc.ModelAbsoluteTolerance = activeDoc.ModelAbsoluteTolerance;
                        doc.ModelAngleToleranceRadians = activeDoc.ModelAngleToleranceRadians;
                    }
                    if (activeDoc.PageUnitSystem != UnitSystem.None && activeDoc.PageUnitSystem != UnitSystem.CustomUnitSystem)
                    {
                        doc.AdjustPageUnitSystem(activeDoc.PageUnitSystem, true);
                        doc.PageAbsoluteTolerance = activeDoc.PageAbsoluteTolerance;
                        doc.PageAngleToleranceRadians = activeDoc.PageAngleToleranceRadians;
                    }
                }
                // Must run inside the using block, because the headless document is disposed when
                // the block ends.
                var content = From(doc);
                // Records the file's time stamp so a later read can tell whether the file has
                // changed.
                content.LastWriteTimeUtc = File.GetLastWriteTimeUtc(uri);

                return content;
            }
        }
    }
}
