/*
 * Describes a language as an identity, a set of capabilities and a fixed array of specifiers, and
 * leaves subclasses to report whether it is awaiting. Equality and hashing use only Id, so two
 * entries with equal identities count as the same language.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Languages
{
    public abstract class LanguageRegistryEntry : IEquatable<LanguageRegistryEntry>
    {
        public LanguageRegistryEntry(LanguageIdentity identity, IEnumerable<ILanguageSpecifier> specifiers)
          : this(identity, LanguageCapabilities.ExecutableTracableText, specifiers)
        {
        }

        public LanguageRegistryEntry(LanguageIdentity identity, LanguageCapabilities capabilities, IEnumerable<ILanguageSpecifier> specifiers)
        {
            this.Id = identity;
            this.Capabilities = capabilities;
            // ToArray copies the sequence once, so later changes to the caller's collection do not
            // reach Specifiers.
            this.Specifiers = specifiers.ToArray();
        }

        public abstract bool IsAwaiting
        {
            get;
        }

        public LanguageIdentity Id { get; }
        public LanguageCapabilities Capabilities { get; }
        public ILanguageSpecifier[] Specifiers { get; }

        public virtual bool Equals(LanguageRegistryEntry other)
        {
            if (other == null)
                return false;

            return this.Id.Equals(other.Id);
        }

        public override int GetHashCode()
        {
            return this.Id.GetHashCode();
        }
    }
}
