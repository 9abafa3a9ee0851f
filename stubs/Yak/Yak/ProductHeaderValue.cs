// Stand-in for the package manager client's product header (the name a client sends to the package server).
namespace Yak
{
  public class ProductHeaderValue
  {
    public ProductHeaderValue(string name) : this(name, null) { }
    public ProductHeaderValue(string name, string version) { Name = name; Version = version; }
    public string Name { get; }
    public string Version { get; }
    public override string ToString() { return string.IsNullOrEmpty(Version) ? Name : Name + "/" + Version; }
  }
}
