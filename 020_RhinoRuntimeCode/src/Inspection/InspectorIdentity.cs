/*
 * An inspector spec whose taxonomy must pass EnsureSpecific, so it can serve as an identity key.
 */
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Inspection
{
    public class InspectorIdentity : InspectorSpec
    {
        [DataConstructor]
        protected InspectorIdentity() { }

        public InspectorIdentity(string taxonomy)
            : base(taxonomy)
        {
            Taxon.EnsureSpecific();
        }
    }
}
