/*
 * Starts the query with a DefaultLanguageResolver that RegisterResolver can replace with any
 * non-null resolver, while Register appends entries to the base class's shared list.
 */
using System;
using System.Linq;

using Rhino.Runtime.Code.Registry;

namespace Rhino.Runtime.Code.Languages
{
    public sealed class LanguageRegistryEntries : LanguageRegistryEntryQuery
    {
        public LanguageRegistryEntries()
          : base(new DefaultLanguageResolver())
        {
        }

        public void RegisterResolver(ILanguageResolver resolver)
        {
            if (resolver == null)
                throw new ArgumentNullException(nameof(resolver));

            this.Resolver = resolver;
        }

        public void Register(LanguageRegistryEntry entry)
        {
            // A linear scan compares Ids, and a clash throws before Add runs, so the list is left
            // unchanged.
            if (this.m_entries.Any(e => e.Id.Equals(entry.Id)))
            {
                throw new AlreadyRegisteredException($"Language with spec {entry.Id} is already registered");
            }

            this.m_entries.Add(entry);
        }
    }
}
