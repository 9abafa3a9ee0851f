using System.Runtime.CompilerServices;

// The browser's panel commands are internal; the tests run them as its buttons do.
[assembly: InternalsVisibleTo("Tests.CSharp")]
