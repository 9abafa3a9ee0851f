/*
 * Reads a text file line by line and turns each usable line into a point, taking X, Y and Z from
 * chosen positions of the separator-split fields. Blank lines, lines starting with the comment
 * prefix and lines without the separator are skipped. Missing or unparseable coordinates become 0,
 * so every line that is kept gives exactly one point.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper.Kernel.Types;
using System.IO;
using Rhino;

namespace IOComponents.ImporterPoints
{
    public class PointImporter : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the PointImporter class.
        /// </summary>
        public PointImporter()
            : base("Import Coordinates", "Coords",
                "Import point coordinates from generic text files.",
                "Params", "Input")
        {
        }

        protected override System.Drawing.Bitmap Icon { get { return Properties.Resources.ImportXYZ_24x24; } }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.quarternary | GH_Exposure.obscure;  }
        }


        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("{B8A66384-FC66-4574-A8A9-AD18E610D623}"); }
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            // ExpireOnFileEvent makes the component solve again when the chosen file changes on
            // disk.
            var fileParam = new Grasshopper.Kernel.Parameters.Param_FilePath
            {
                FileFilter = "All files|*.*|Text files (*.txt)|*.txt",
                ExpireOnFileEvent = true
            };
            pManager.AddParameter(fileParam, "File", "F", "Location of point text file", GH_ParamAccess.item);
            // Separator and indices have defaults, so a comma-separated X,Y,Z file works without
            // further input.
            pManager.AddTextParameter("Separator", "S", "Coordinate fragment separator", GH_ParamAccess.item, ",");
            pManager.AddTextParameter("Comment", "C", "Optional comment line start", GH_ParamAccess.item);
            pManager.AddIntegerParameter("X Index", "X", "Index of point X coordinate", GH_ParamAccess.item, 0);
            pManager.AddIntegerParameter("Y Index", "Y", "Index of point Y coordinate", GH_ParamAccess.item, 1);
            pManager.AddIntegerParameter("Z Index", "Z", "Index of point Z coordinate", GH_ParamAccess.item, 2);

            // Input 2 is the comment prefix, the only input that may stay empty.
            pManager[2].Optional = true;
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddPointParameter("Points", "P", "Imported points", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object can be used to retrieve data from input parameters and 
        /// to store data in output parameters.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            string fileLocation = null;
            string separator = string.Empty;
            string comment = string.Empty;
            int xIndex = -1;
            int yIndex = -1;
            int zIndex = -1;

            // Only the comment input may be missing; any other absent input ends the solution with
            // no output.
            if (!DA.GetData(0, ref fileLocation)) { return; }
            if (!DA.GetData(1, ref separator)) { return; }
            DA.GetData(2, ref comment);
            if (!DA.GetData(3, ref xIndex)) { return; }
            if (!DA.GetData(4, ref yIndex)) { return; }
            if (!DA.GetData(5, ref zIndex)) { return; }

            if (string.IsNullOrEmpty(separator))
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Separator may not be zero-length");
                return;
            }
            // A null comment is replaced with an empty string so the comment check can safely test
            // its length.
            if (string.IsNullOrEmpty(comment))
            {
                comment = string.Empty;
            }

            string[] lines = null;
            try
            {
                lines = System.IO.File.ReadAllLines(fileLocation);
            }
            catch (Exception e)
            {
                // Read failures such as a missing or locked file are reported as errors, and lines
                // stays null so nothing is output.
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Error while parsing file: " + e.Message);
            }
            if (lines == null)
            {
                return;
            }
            List<GH_Point> points = new List<GH_Point>();
            // String.Split with a multi-character separator needs the string-array overload.
            string[] separators = new string[] { separator }; //annoying workaround...

            foreach (string line in lines)
            {
                if (string.IsNullOrWhiteSpace(line))
                {
                    continue; //skip bogus lines;
                }
                // The comment prefix is compared after trimming, so indented comment lines are
                // skipped too.
                if (comment.Length > 0 && line.Trim().StartsWith(comment, StringComparison.Ordinal))
                {
                    continue; //skip commented lines
                }
                if (!line.Contains(separator))
                {
                    continue; //skip lines without the maths;
                }
                // StringSplitOptions.None keeps empty fields, so positions stay aligned: "1,,3"
                // gives fields "1", "" and "3", and Y reads the empty field.
                string[] fragments = line.Split(separators, StringSplitOptions.None);
                if (fragments == null || fragments.Length == 0)
                {
                    continue;
                }
                // An index outside the fields keeps the "0.0" default: "1,2" with Z index 2 gives
                // z = 0.
                string sx = "0.0";
                string sy = "0.0";
                string sz = "0.0";
                if (xIndex >= 0 && xIndex < fragments.Length)
                {
                    sx = fragments[xIndex];
                }
                if (yIndex >= 0 && yIndex < fragments.Length)
                {
                    sy = fragments[yIndex];
                }
                if (zIndex >= 0 && zIndex < fragments.Length)
                {
                    sz = fragments[zIndex];
                }
                Double x; double y; double z;
                // Invariant culture means a dot is always the decimal mark. A failed parse leaves
                // 0, so "1.5;2;abc" split on ";" gives the point (1.5, 2, 0).
                double.TryParse(sx, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out x);
                double.TryParse(sy, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out y);
                double.TryParse(sz, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out z);

                points.Add(new GH_Point(new Point3d(x, y, z)));
            }

            DA.SetDataList(0, points);
        }
    }
}
