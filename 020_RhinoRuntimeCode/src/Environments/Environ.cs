/*
 * Provides a package environment that always uses IEnvironConnection connections.
 */
namespace Rhino.Runtime.Code.Environments
{
    /// <summary>
    /// Subclasses choose only TPackage; every member comes from the two-parameter base.
    /// </summary>
    public abstract class Environ<TPackage> : Environ<TPackage, IEnvironConnection> where TPackage : IPackage
    {
    }
}
