// Stand-in for the CAD host's older API: assembly attributes.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Host")]
