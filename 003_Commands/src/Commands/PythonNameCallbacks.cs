/*
 * Rebuilds a curve through an embedded Python 3 script for callers that pass named parameters. The
 * callback validates the inputs, runs the script with them as variables, and writes the result
 * code and rebuilt curve back into the same arguments. The script object and its source load on
 * first use and are kept in static fields for later calls.
 */
using System;
using Rhino;
using Rhino.Geometry;
using Rhino.Runtime;

namespace Commands.Commands
{
    static class PythonNameCallbacks
    {
        static PythonScript _pythonElmo;
        static string _elmoString;

        static readonly Guid s_ip_id = new Guid("c9cba87a-23ce-4f15-a918-97645c05cde7");
        /// <summary>
        /// Returns null when no plug-in object exists for the id; otherwise asks it dynamically for
        /// a Python 3 script object.
        /// </summary>
        static PythonScript GetPython3Script()
        {
            object ip = RhinoApp.GetPlugInObject(s_ip_id);
            return ip == null? null: ((dynamic)ip).CreatePython3Script() as PythonScript;
        }

        public static void RebuildCurveElmo(object sender, NamedParametersEventArgs args)
        {
            // Failure is written first, so every early return below leaves a failure result for
            // the caller.
            args.Set("result", (int)Rhino.Commands.Result.Failure);
            if (!args.TryGetGeometry("curve", out var geometry) || geometry == null || geometry.Length != 1)
                return;
            var curve = geometry[0] as Curve;
            if (curve == null)
                return;
            if (!args.TryGetInt("PointCount", out var pointCount) || pointCount < 2)
                return;
            if (!args.TryGetInt("Degree", out var degree) || degree < 1)
                return;
            if (!args.TryGetBool("PreserveTangents", out var preserveTangents))
                return;
            if (_pythonElmo == null)
            {
                _pythonElmo = GetPython3Script();
                if (_pythonElmo == null)
                    return;
                var stream = typeof(PythonNameCallbacks).Assembly.GetManifestResourceStream("Commands.python.RebuildCurve.function.py");
                if (stream == null)
                    return;
                var reader = new System.IO.StreamReader(stream);
                _elmoString = reader.ReadToEnd();
                reader.Close();
            }
            _pythonElmo.SetVariable("_curve", curve);
            _pythonElmo.SetVariable("_point_count", pointCount);
            _pythonElmo.SetVariable("_degree", degree);
            _pythonElmo.SetVariable("_preserve_tangents", preserveTangents);
            // Resetting the output to 0 keeps a curve from an earlier call from being read as this
            // call's result; anything left that isn't a Curve reads as null.
            _pythonElmo.SetVariable("_rebuilt_curve", 0);
            _pythonElmo.ExecuteScript(_elmoString);
            var rebuiltCurve = _pythonElmo.GetVariable("_rebuilt_curve") as Curve;
            if (rebuiltCurve != null)
            {
                args.Set("result", (int)Rhino.Commands.Result.Success);
                args.Set("rebuiltCurve", rebuiltCurve);
            }
        }
    }
}
