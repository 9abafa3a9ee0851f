using System.Runtime.CompilerServices;

// The OpenGL wrapper is internal; the tests and its example drive it directly.
[assembly: InternalsVisibleTo("Tests.CSharp")]
[assembly: InternalsVisibleTo("Examples")]
