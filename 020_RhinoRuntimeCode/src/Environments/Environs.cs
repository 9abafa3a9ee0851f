/*
 * Shorthand base for environ collections whose environs use the plain IEnvironConnection as their
 * connection type.
 */
namespace Rhino.Runtime.Code.Environments
{
  public abstract class Environs<TEnviron, TPackageSpec, TPackage>
    : Environs<TEnviron, TPackageSpec, TPackage, IEnvironConnection>
    where TEnviron : Environ<TPackage, IEnvironConnection>
    where TPackageSpec : PackageSpec
    where TPackage : IPackage
  {
    protected Environs() { }
  }
}
