// Stand-in for the CAD host's Eto-based user interface library: assembly attributes.
[assembly: System.Reflection.AssemblyVersion("8.0.0.0")]
