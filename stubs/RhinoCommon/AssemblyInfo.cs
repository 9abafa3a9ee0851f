// Stand-in for the CAD host's API: assembly attributes.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Host")]
[assembly: System.Reflection.AssemblyVersion("8.0.0.0")]
