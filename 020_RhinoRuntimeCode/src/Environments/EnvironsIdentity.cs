/*
 * Identifies one environs by a required name plus the taxonomy held by EnvironsSpec.
 * EnvironsRegistry keys its dictionary on this type. The constructor rejects a missing name and
 * then requires the taxonomy to be specific.
 */
using System;
using JetBrains.Annotations;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Environments
{
    public class EnvironsIdentity : EnvironsSpec
    {
        [NotNull]
        public string Name { get; }
        
        [DataConstructor]
        protected EnvironsIdentity() { }
        public EnvironsIdentity(string name, string taxonomy)
            : base(taxonomy)
        {
            // An empty name throws the same ArgumentNullException as a null one.
            if (string.IsNullOrEmpty(name))
                throw new ArgumentNullException(nameof(name));

            Name = name;

            Taxon.EnsureSpecific();
        }

        public override bool Equals(RegistrySpec other)
        {
            if (!base.Equals(other)) return false;

            var environsIdentity = other as EnvironsIdentity;
            // Once the base comparison passes, a plain spec that is not an identity counts as
            // equal, and names are compared only between two identities.
            return environsIdentity == null || Name == environsIdentity.Name;
        }

        /// <inheritdoc />
        public override string ToString()
        {
            return Name + " (" + Taxon.Id + ")";
        }
    }
}
