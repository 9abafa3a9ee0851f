using System.Runtime.CompilerServices;

// The OpenGL wrapper is internal; the tests drive it directly.
[assembly: InternalsVisibleTo("Tests.CSharp")]
