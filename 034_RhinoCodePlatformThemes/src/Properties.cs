// The editor draws its theme icons through this assembly's SVG renderer.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("RhinoCodeEditor.Editor")]
