/*
 * Wraps an assembly already loaded in the process as a library file that is available on the host.
 * Its Id is the assembly's location, or its simple name when the location is blank.
 */
using System;
using System.Reflection;

namespace Rhino.Runtime.Code.Environments
{
  public class LoadedLibraryFile : LibraryFile
  {
    public LoadedLibraryFile(Assembly assembly)
      : base(string.IsNullOrWhiteSpace(assembly.Location) ? assembly.GetName().Name : assembly.Location)
    {
      var name = assembly.GetName();

      Version = new PackageVersion(name.Version);
      // The title reuses Id, so it shows either the path or the name.
      Title = Id;
      Description = assembly.IsDynamic ? "Dynamically-generated .NET Assembly" : ".NET Assembly";

      Availability = PackageAvailability.AvailableOnHost;
      IsLibrary = true;
    }
  }
}
