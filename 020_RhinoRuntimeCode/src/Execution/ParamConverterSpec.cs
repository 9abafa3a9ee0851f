/*
 * Describes a converter taxonomy that the converter registry uses for filtering; it wraps the
 * general registry spec, can be parsed from text and prints as its taxon id.
 */
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Execution
{
  public class ParamConverterSpec : RegistrySpec
  {
    public static bool TryParse(string spec, out ParamConverterSpec paramConvSpec)
    {
      // The out value stays null when the text does not parse as a taxonomy.
      paramConvSpec = null;
      if (RegistrySpec.TryParse(spec, out RegistrySpec.SpecTaxonomy res))
      {
        paramConvSpec = new ParamConverterSpec(res);
        return true;
      }
      return false;
    }

    #region Taxonomies

    public static ParamConverterSpec Any { get; } = new ParamConverterSpec();

    #endregion Taxonomies


    [DataConstructor]
    protected ParamConverterSpec()
    {

    }

    public ParamConverterSpec(RegistrySpec.SpecTaxonomy taxonomy) : base(taxonomy)
    {
    }
    public ParamConverterSpec(string taxonomy) : base(taxonomy)
    {
    }

    public override string ToString()
    {
      return Taxon.Id;
    }
  }


}
