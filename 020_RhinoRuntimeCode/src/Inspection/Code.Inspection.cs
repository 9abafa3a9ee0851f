/*
 * Defines inspection hooks around running code: a package check that may return an overriding
 * spec, a pre-run check returning a bool, and after-run and exception callbacks.
 */
using System;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;

using Rhino.Runtime.Code.Serialization;

#nullable disable
#pragma warning disable CS1591, CS1572, CS1573

namespace Rhino.Runtime.Code.Inspection
{
  /// <summary>
  /// Declared without an access modifier, so it is internal; the public registry carries the same
  /// four calls without the Id.
  /// </summary>
  interface IInspector
  {
    InspectorIdentity Id { get; }

    bool InspectPackage(PackageSpec spec, out PackageSpec overrideSpec);
    bool InspectBefore(Code code, RunContext context);
    void InspectAfter(Code code, RunContext context);
    void InspectException(Code code, RunContext context, Exception ex);
  }

  public interface IInspectorRegistry
  {
    bool InspectPackage(PackageSpec spec, out PackageSpec overrideSpec);
    bool InspectBefore(Code code, RunContext context);
    void InspectAfter(Code code, RunContext context);
    void InspectException(Code code, RunContext context, Exception ex); 
  }
}

#pragma warning restore CS1591, CS1572, CS1573
#nullable restore
