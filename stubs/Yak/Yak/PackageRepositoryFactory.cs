// Stand-in for the package manager client's source factory.
namespace Yak
{
  public static class PackageRepositoryFactory
  {
    public static IPackageRepository Create(string source, ProductHeaderValue product)
    {
      return new PackageServerRepository(source.Trim(), product);
    }
  }
}
