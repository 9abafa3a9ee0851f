/*
 * Abstract base for a connection to an environ that queries local or remote packages. Derived
 * classes implement the three query methods with their own package info type, and the explicit
 * IEnvironConnection members cast those typed sequences to IPackageInfo sequences. The
 * single-argument variant fixes that type to IPackageInfo itself. Dispose follows the standard
 * pattern, with an empty virtual Dispose(bool) for derived cleanup.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace Rhino.Runtime.Code.Environments
{
  public abstract class EnvironConnection<TEnviron> : EnvironConnection<TEnviron, IPackageInfo>
    where TEnviron : IEnviron
  {
    protected EnvironConnection(TEnviron environ, ConnectionContext context) : base(environ, context)
    {
    }
  }

  public abstract class EnvironConnection<TEnviron, TPackageInfo> : IEnvironConnection
    where TEnviron : IEnviron
    where TPackageInfo : IPackageInfo
  {
    protected readonly TEnviron m_environ;
    protected readonly ConnectionContext m_context;

    public abstract IEnumerable<TPackageInfo> QueryLocal(CancellationToken token);

    public abstract IEnumerable<TPackageInfo> QueryLocal(IEnumerable<PackageSpec> specs, CancellationToken token);

    public abstract IEnumerable<TPackageInfo> Query(IEnumerable<PackageSpec> specs, EnvironQueryOptions options, CancellationToken token);

    /// <summary>
    /// Defaults to true; derived connections that need no network access may set it to false.
    /// </summary>
    public bool RequiresWeb { get; protected set; } = true;

    protected EnvironConnection(TEnviron environ, ConnectionContext context)
    {
      m_environ = environ;
      m_context = context;
    }

    IEnumerable<IPackageInfo> IEnvironConnection.QueryLocal(CancellationToken token) => (IEnumerable<IPackageInfo>)QueryLocal(token);

    IEnumerable<IPackageInfo> IEnvironConnection.QueryLocal(IEnumerable<PackageSpec> specs, CancellationToken token) => (IEnumerable<IPackageInfo>)QueryLocal(specs, token);

    IEnumerable<IPackageInfo> IEnvironConnection.Query(IEnumerable<PackageSpec> specs, EnvironQueryOptions options, CancellationToken token) => (IEnumerable<IPackageInfo>)Query(specs, options, token);

    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }

    /// <summary>
    /// Empty here; overrides release their own resources when disposing is true.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    { }
  }
}
