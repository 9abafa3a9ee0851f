/*
 * Collection of NuGet environments that always hands out one shared global environment:
 * CreateEnviron ignores its name, and DeleteEnviron removes nothing and reports success.
 */
namespace Rhino.Runtime.Code.Environments
{
  public class NugetEnvirons : Environs<NugetEnviron, NugetPackage>
  {
    /// <summary>
    /// Process-wide instance; NugetPackage.GetLibraries() with no argument uses its Shared
    /// environment.
    /// </summary>
    public static NugetEnvirons User
    {
      get;
    } = new NugetEnvirons();

    public NugetEnvirons() { }

    public override NugetEnviron Shared
    {
      get;
    } = new NugetEnviron();

    public override NugetEnviron CreateEnviron(string name)
    {
      return Shared;
    }

    public override bool DeleteEnviron(NugetEnviron environ)
    {
      return true;
    }
  }
}
