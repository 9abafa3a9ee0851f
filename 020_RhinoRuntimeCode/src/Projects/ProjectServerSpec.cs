/*
 * Registry spec that identifies a project server by taxonomy alone, with no version part. TryParse
 * leaves the result null and returns false when the text does not parse. Any is
 * default-constructed, and ToString gives only the taxon id.
 */
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Projects {
  public class ProjectServerSpec : RegistrySpec {
    public static bool TryParse(string spec, out ProjectServerSpec ProjectServerSpec) {
      ProjectServerSpec = null;
      RegistrySpec.SpecTaxonomy taxonomy;
      if (RegistrySpec.TryParse(spec, out taxonomy)) {
        ProjectServerSpec = new ProjectServerSpec(taxonomy);
        return true;
      }
      return false;
    }

    public static ProjectServerSpec Any { get; } = new ProjectServerSpec();

    [DataConstructor]
    protected ProjectServerSpec() { }
    public ProjectServerSpec(RegistrySpec.SpecTaxonomy taxonomy) : base(taxonomy) { }
    /// <summary>
    /// The string is converted through the SpecTaxonomy cast before reaching the base constructor.
    /// </summary>
    public ProjectServerSpec(string taxonomy) : base((RegistrySpec.SpecTaxonomy)taxonomy) { }
    public override string ToString() { return Taxon.Id; }
  }
}
