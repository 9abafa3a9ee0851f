using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Execution.Profiling
{
  /// <summary>
  /// A specification for queries. Can contain wildcards.
  /// </summary>
  public class QuerySpec : RegistrySpec
  {
    [DataConstructor]
    protected QuerySpec()
    {
    }

    /// <inheritdoc />
    public QuerySpec(string taxonomy) : base((SpecTaxonomy) taxonomy)
    {
    }

    /// <inheritdoc />
    public override string ToString()
    {
      return Taxon.Id;
    }
  }
}
