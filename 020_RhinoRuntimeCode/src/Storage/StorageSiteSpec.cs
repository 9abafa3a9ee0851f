/*
 * Describes which storage sites to select, built from a taxonomy object or a taxonomy string, with
 * Any built from no taxonomy.
 */
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage
{
  public class StorageSiteSpec : RegistrySpec
  {
    #region Static Interface
    public static bool TryParse(string spec, out StorageSiteSpec storageSiteSpec)
    {
      storageSiteSpec = null;
      // Delegates parsing to the base RegistrySpec parser and wraps a successful taxonomy; on
      // failure the out value stays null.
      if (TryParse(spec, out RegistrySpec.SpecTaxonomy tx))
      {
        storageSiteSpec = new StorageSiteSpec(tx);
        return true;
      }
      return false;
    }

    /// <summary>
    /// Built with the parameterless constructor, which is also the one marked for data
    /// deserialization.
    /// </summary>
    public static StorageSiteSpec Any { get; } = new StorageSiteSpec();
    #endregion

    #region Lifetime
    [DataConstructor]
    protected StorageSiteSpec() { }
    public StorageSiteSpec(SpecTaxonomy taxonomy) : base(taxonomy) { }
    public StorageSiteSpec(string taxonomy) : base(taxonomy) { }
    #endregion

    /// <summary>
    /// Prints only the taxon id.
    /// </summary>
    public override string ToString() => Taxon.Id;
  }
}
