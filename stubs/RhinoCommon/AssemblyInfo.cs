// Stand-in for the CAD host's API: assembly attributes.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Host")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Toolbars")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ExportPDF")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Commands")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Rhino.UI")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Tests.CSharp")]
[assembly: System.Reflection.AssemblyVersion("8.0.0.0")]
