/*
 * Two hidden commands let the user pick a Rhino model file and print its earth anchor latitude,
 * longitude and elevation to the command line. The first reads only the anchor data with
 * File3dm.ReadEarthAnchorPoint, while the second loads the whole model with File3dm.Read and takes
 * its EarthAnchorPoint property. Both share the same dialog setup, existence check and output
 * lines. They return Cancel when the dialog is dismissed, Nothing when the file is missing or
 * cannot be read, and Success after printing.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.Hidden)]
    public class TestImportEarthAnchor : Command
    {
        public override string EnglishName
        {
            get { return "TestImportEarthAnchor"; }
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var dlg = new Rhino.UI.OpenFileDialog();
            // One filter entry covers both the .3dm and .3dx extensions, so files of either type
            // are listed under the same label.
            dlg.Filter = "Rhino 3D Models (*.3dm)|*.3dm;*.3dx";
            dlg.DefaultExt = ".3dm";
            if (dlg.ShowOpenDialog())
            {
                string path = dlg.FileName;
                path.Trim();

                if (string.IsNullOrEmpty(path))
                {
                    return Result.Nothing;
                }

                // A missing file is reported on the command line and ends with Result.Nothing
                // rather than Failure.
                if (!System.IO.File.Exists(path))
                {
                    RhinoApp.WriteLine("File not found.");
                    return Result.Nothing;
                }
                // Only the earth anchor data is read from the file, with no geometry loaded; a
                // null return is treated as a failed read.
                var ea = Rhino.FileIO.File3dm.ReadEarthAnchorPoint(path);
                if (null == ea)
                {
                    RhinoApp.WriteLine("Read failed.");
                    return Result.Nothing;
                }

                // The three values are printed with default number formatting, exactly as the
                // anchor properties hold them.
                RhinoApp.WriteLine(string.Format("Latitude: {0}",  ea.EarthBasepointLatitude));
                RhinoApp.WriteLine(string.Format("Longitude: {0}", ea.EarthBasepointLongitude));
                RhinoApp.WriteLine(string.Format("Elevation: {0}", ea.EarthBasepointElevation));

                return Result.Success;
            }

            // This is reached only when the open dialog is dismissed without choosing a file.
            return Result.Cancel;
        }
    }

    [CommandStyle(Style.Hidden)]
    public class TestImportEarthAnchor2 : Command
    {
        public override string EnglishName
        {
            get { return "TestImportEarthAnchor2"; }
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var dlg = new Rhino.UI.OpenFileDialog();
            dlg.Filter = "Rhino 3D Models (*.3dm)|*.3dm;*.3dx";
            dlg.DefaultExt = ".3dm";
            if (dlg.ShowOpenDialog())
            {
                string path = dlg.FileName;
                path.Trim();

                if (string.IsNullOrEmpty(path))
                {
                    return Result.Nothing;
                }

                if (!System.IO.File.Exists(path))
                {
                    RhinoApp.WriteLine("File not found.");
                    return Result.Nothing;
                }

                // The entire model is loaded into memory here, so this path costs more than
                // ReadEarthAnchorPoint on large files.
                var file = Rhino.FileIO.File3dm.Read(path);
                if (null == file)
                {
                    RhinoApp.WriteLine("Read failed.");
                    return Result.Nothing;
                }
                // The same "Read failed." message covers both a null file and a file without an
                // anchor, so the output cannot tell the two apart.
                var ea = file.EarthAnchorPoint;
                if (null == ea)
                {
                    RhinoApp.WriteLine("Read failed.");
                    return Result.Nothing;
                }

                RhinoApp.WriteLine(string.Format("Latitude: {0}",  ea.EarthBasepointLatitude));
                RhinoApp.WriteLine(string.Format("Longitude: {0}", ea.EarthBasepointLongitude));
                RhinoApp.WriteLine(string.Format("Elevation: {0}", ea.EarthBasepointElevation));

                return Result.Success;
            }

            return Result.Cancel;
        }
    }
}
