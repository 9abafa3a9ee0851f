/*
 * Wraps a registry taxonomy, which may hold wildcards, as a specification used to pick out
 * measures.
 */
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;
using static Rhino.Runtime.Code.Registry.RegistrySpec;

namespace Rhino.Runtime.Code.Execution.Profiling
{
  /// <summary>
  /// A specification for measures. Can contain wildcards.
  /// </summary>
  public class MeasureSpec : RegistrySpec
  {
    public static bool TryParse(string spec, out MeasureSpec measureSpec)
    {
      measureSpec = null;
      // On a parse failure measureSpec stays null and false is returned; on success the parsed
      // taxonomy is wrapped in a new spec.
      if (RegistrySpec.TryParse(spec, out SpecTaxonomy taxonomy))
      {
        measureSpec = new MeasureSpec(taxonomy);
        return true;
      }

      return false;
    }

    public static MeasureSpec Any { get; } = new MeasureSpec();

    [DataConstructor]
    protected MeasureSpec()
    {
    }

    /// <inheritdoc />
    public MeasureSpec(SpecTaxonomy taxonomy) : base(taxonomy)
    {
    }

    /// <inheritdoc />
    public MeasureSpec(string taxonomy) : base((SpecTaxonomy) taxonomy)
    {
    }

    /// <inheritdoc />
    public override string ToString()
    {
      // Prints only the taxonomy id, unlike an identity, which also shows its name.
      return Taxon.Id;
    }
  }
}
