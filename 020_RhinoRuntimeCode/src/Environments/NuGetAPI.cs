/*
 * Holds one shared NuGet source repository for the public nuget.org V3 feed, created once when the
 * type initializes.
 */
using System.Net.Http;
using NuGet.Common;
using NuGet.Frameworks;
using NuGet.Packaging;
using NuGet.Protocol;
using NuGet.Protocol.Core.Types;

namespace Rhino.Runtime.Code.Environments
{
  public static class NuGetAPI
  {
    public static SourceRepository Repository { get; } = NuGet.Protocol.Core.Types.Repository.Factory.GetCoreV3("https://api.nuget.org/v3/index.json");
  }
}
