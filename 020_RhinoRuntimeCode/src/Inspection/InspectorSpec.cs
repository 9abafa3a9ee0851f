/*
 * A registry spec for selecting inspectors, built from a taxonomy given directly, as a string, or
 * parsed with TryParse. Any is built with the parameterless constructor.
 */
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Inspection
{
    public class InspectorSpec : RegistrySpec
    {
        #region Methods

        /// <summary>
        /// Delegates parsing to RegistrySpec. On failure the out value stays null.
        /// </summary>
        public static bool TryParse(string spec, out InspectorSpec inspectorSpec)
        {
            inspectorSpec = null;
            if (RegistrySpec.TryParse(spec, out SpecTaxonomy taxonomy))
            {
                inspectorSpec = new InspectorSpec(taxonomy);
                return true;
            }
            return false;
        }

        #endregion

        #region Presets

        /// <summary>
        /// One shared instance, built with no taxonomy.
        /// </summary>
        public static InspectorSpec Any { get; } = new InspectorSpec();

        #endregion

        #region Constructors

        [DataConstructor]
        protected InspectorSpec() { }
        public InspectorSpec(SpecTaxonomy taxonomy) : base(taxonomy) { }
        public InspectorSpec(string taxonomy) : base(taxonomy) { }

        #endregion
    }
}
