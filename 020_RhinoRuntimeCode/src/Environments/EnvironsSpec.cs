/*
 * Describes a set of environs by taxonomy alone, for matching registry entries; EnvironsIdentity
 * extends it with a name. Specs come from a taxonomy object, a taxonomy string, or parsed text.
 */
using JetBrains.Annotations;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Environments
{
    public class EnvironsSpec : RegistrySpec
    {
        /// <summary>
        /// Built with the parameterless constructor, so no taxonomy is supplied here.
        /// </summary>
        [NotNull] public static EnvironsSpec Any { get; } = new EnvironsSpec();

        public static bool TryParse([NotNull] string spec, out EnvironsSpec environsSpec)
        {
            // On failure the out value stays null.
            environsSpec = null;

            if (RegistrySpec.TryParse(spec, out SpecTaxonomy taxonomy))
            {
                environsSpec = new EnvironsSpec(taxonomy);
                return true;
            }

            return false;
        }

        [DataConstructor]
        protected EnvironsSpec() { }
        public EnvironsSpec(SpecTaxonomy taxonomy) : base(taxonomy)
        {
        }

        public EnvironsSpec(string taxonomy) : base(taxonomy)
        {
        }

        /// <inheritdoc />
        public override string ToString()
        {
            // Shows only the taxonomy id, whereas an identity adds its name.
            return Taxon.Id;
        }
    }
}
