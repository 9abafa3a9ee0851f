using Rhino.Runtime.Code.Registry;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Languages
{
    /// <summary>
    /// Immutable-style query over language registry entries: every filter returns a new instance
    /// that shares Resolver but owns its own copy of the matching entries, so narrowing never
    /// alters the source query.
    /// </summary>
    public class LanguageRegistryEntryQuery : LanguageRegistryEntrySet
    {
        /// <summary>
        /// The <see cref="ILanguageResolver"/> that is used by default for
        /// queries where no resolver is explicitly provided.
        /// </summary>
        public ILanguageResolver Resolver { get; protected set; }

        /// <summary>
        /// Constructs a new <see cref="LanguageRegistryEntryQuery"/>, with 
        /// no entries to query yet.
        /// </summary>
        /// <param name="resolver">The <see cref="ILanguageResolver"/> the registry should 
        /// use by default in queries for which no resolver is explicitly provided.</param>
        public LanguageRegistryEntryQuery(ILanguageResolver resolver)
        {
            // Empty set: every QuerySpec call on this instance yields LanguageSpec.Any and every
            // resolution fails until entries are supplied.
            m_entries = new HashSet<LanguageRegistryEntry>();
            Resolver = resolver;
        }
        /// <summary>
        /// Constructs a new <see cref="LanguageRegistryEntryQuery"/>, initially with a 
        /// provided collection of entries.
        /// </summary>
        /// <param name="entries">The entries this query should initially be restricted to.</param>
        /// <param name="resolver">The <see cref="ILanguageResolver"/> the query should use by default in queries for 
        /// which no resolver is explicitly provided.</param>
        public LanguageRegistryEntryQuery(ILanguageResolver resolver, IEnumerable<LanguageRegistryEntry> entries)
        {
            // Copying into a HashSet drops duplicate entries and materializes the lazy Where
            // filters passed in by the filter methods, so later changes to the source set do not
            // leak in.
            m_entries = new HashSet<LanguageRegistryEntry>(entries);
            Resolver = resolver;
        }
        /// <summary>
        /// Constructs a new <see cref="LanguageRegistryEntryQuery"/>, initially with a collection
        /// of entries matching the provided query.
        /// </summary>
        /// <param name="query"><see cref="LanguageRegistryEntryQuery"/> whose satisfying entries are to filter this query to by default.</param>
        /// <param name="resolver">The <see cref="ILanguageResolver"/> the query should use by default in queries for 
        /// which no resolver is explicitly provided.</param>
        public LanguageRegistryEntryQuery(ILanguageResolver resolver, LanguageRegistryEntryQuery query)
        {
            // Only the entries of query are copied; its Resolver is ignored in favour of the
            // one passed here.
            m_entries = new HashSet<LanguageRegistryEntry>(query.m_entries);
            Resolver = resolver;
        }
        /// <summary>
        /// Returns a query informed by this one, but restricted to only language registry entries whose identifier satisfies the provided specification.
        /// </summary>
        /// <param name="query">The <see cref="LanguageSpec"/> used to restrict which entries should be included.</param>
        /// <returns>The new query informed by this one.</returns>
        public LanguageRegistryEntryQuery WherePasses(LanguageSpec query)
        {
            if (query == null) { throw new ArgumentNullException(nameof(query)); }
            // The filter runs eagerly inside the new query's constructor, so query.Matches is
            // called once per entry now, not at enumeration time.
            return new LanguageRegistryEntryQuery(
                    Resolver,
                    m_entries.Where(s => query.Matches(s.Id))
            );
        }
        /// <summary>
        /// Returns a query informed by this one, but restricted to only language registry entries that pass a predicate.
        /// </summary>
        /// <param name="predicate">The test to restrict which entries should be included.</param>
        /// <returns>The new query informed by this one.</returns>
        public LanguageRegistryEntryQuery WherePasses(Func<LanguageRegistryEntry, bool> predicate)
        {
            if (predicate == null) { throw new ArgumentNullException(nameof(predicate)); }
            return new LanguageRegistryEntryQuery(
                    Resolver,
                    m_entries.Where(s => predicate(s))
            );
        }
        /// <summary>
        /// Returns a query informed by this one, but restricted to only language registry entries whose capabilities include the ability to execute.
        /// </summary>
        /// <returns>The new query informed by this one.</returns>
        public LanguageRegistryEntryQuery WhereExecuteCapable() => new LanguageRegistryEntryQuery(
                Resolver,
                m_entries.Where(s => s.Capabilities.CanExecute)
        );
        /// <summary>
        /// Returns a query informed by this one, but restricted to only language registry entries whose capabilities include the ability to be traced.
        /// </summary>
        /// <returns>The new query informed by this one.</returns>
        public LanguageRegistryEntryQuery WhereTraceCapable() => new LanguageRegistryEntryQuery(
                Resolver,
                m_entries.Where(s => s.Capabilities.CanExecute && s.Capabilities.CanTrace)
        );
        /// <summary>
        /// Returns a query informed by this one, but restricted to only language registry entries whose capabilities include the ability to be tested.
        /// </summary>
        /// <returns>The new query informed by this one.</returns>
        public LanguageRegistryEntryQuery WhereTestCapable() => new LanguageRegistryEntryQuery(
                Resolver,
                m_entries.Where(s => s.Capabilities.CanTest)
        );
        /// <summary>
        /// Keeps only entries flagged IsAwaiting, with the same Resolver.
        /// </summary>
        public LanguageRegistryEntryQuery QueryAwaiting() => new LanguageRegistryEntryQuery(
            Resolver,
            m_entries.Where(a => a.IsAwaiting)
        );
        /// <summary>
        /// Filters the awaiting subset by spec; spec is not null-checked, so a null spec throws
        /// from inside the lambda.
        /// </summary>
        public LanguageRegistryEntryQuery QueryAwaiting(LanguageSpec spec) => new LanguageRegistryEntryQuery(
            Resolver,
            QueryAwaiting().Where(e => spec.Matches(e.Id))
        );
        /// <summary>
        /// Returns the highest <see cref="LanguageSpec"/> of the results of running this query over <paramref name="code"/>.
        /// The <i>code</i> may impart no specific values, in which case it will simply be the 
        /// <see cref="LanguageSpec.WildMajor"/>, and will find any latest version in the family.
        /// </summary>
        /// <param name="code"></param>
        /// <returns>The highest spec posted by this query over the <i>code</i>.</returns>
        public LanguageSpec QuerySpec(ICode code)
        {
            // QuerySpecs returns a materialized set, so Any and Max do not rerun the specifiers.
            var opinions = QuerySpecs(code);
            // With no opinions the result is LanguageSpec.Any, which DefaultLanguageResolver
            // refuses to resolve, never null.
            if (opinions.Any())
                return opinions.Max();
            else
                return LanguageSpec.Any;
        }
        /// <summary>
        /// Returns a value indicating whether or not this query forms a 
        /// specification from the provided code.
        /// </summary>
        /// <param name="code">The code to query against.</param>
        /// <param name="spec">The <see cref="LanguageSpec"/> that was formed, or <see langword="null"/> if no <see cref="ILanguageSpecifier"/> within this query had an opinion.</param>
        /// <returns><see langword="true"/> if at least one <see cref="ILanguageSpecifier"/> within this query had an opinion, <see langword="false"/> otherwise.</returns>
        public bool TryQuerySpec(ICode code, out LanguageSpec spec)
        {
            // Null on failure, unlike QuerySpec, which falls back to LanguageSpec.Any.
            spec = null;
            var opinions = QuerySpecs(code);
            if (opinions.Any())
            {
                // Max relies on LanguageSpec ordering; when several specifiers disagree, the
                // highest spec wins.
                spec = opinions.Max();
                return true;
            }
            return false;
        }
        /// <summary>
        /// Runs this query against code to express an opinion about whatever spec it should follow, returning each opinion as a collection.
        /// In essence, each specifier of each entry is used to query <paramref name="code"/>.
        /// </summary>
        /// <param name="code">The <see cref="ICode"/> to run the query against.</param>
        /// <returns>The distinct specs the specifiers formed.</returns>
        protected IEnumerable<LanguageSpec> QuerySpecs(ICode code)
        {
            // A set, so identical opinions from different entries or specifiers count once.
            var opinions = new HashSet<LanguageSpec>();

            // Deferred code is read before any specifier looks at it; the TryRead result is
            // ignored, so specifiers still run on code that failed to read.
            if (code is ICodeDeferred deferred)
                deferred.TryRead();

            foreach (var entry in m_entries)
            {
                foreach (var specifier in entry.Specifiers)
                {
                    // A specifier with no opinion returns false and contributes nothing; only true
                    // results are kept.
                    if (specifier.Specify(code, out var specified))
                        opinions.Add(specified);
                }
            }
            return opinions;
        }

        /// <summary>
        /// Attempts to resolve a langauge <i>entry</i> in the provided <paramref name="resolver"/> (or <see cref="Resolver"/> if no resolver was provided)
        /// that closely adheres to the provided <paramref name="spec"/>.
        /// </summary>
        /// <param name="spec">The <see cref="LanguageSpec"/> whose provisions the resolution attempts to honor.</param>
        /// <param name="entry">The language registry entry that was resolved, or <see langword="null"/> is the resolution failed.</param>
        /// <param name="resolver">The <see cref="ILanguageResolver"/> to use to conduct the resolution, 
        /// or empty to, by default, use the <see cref="Resolver"/> of this query.</param>
        /// <returns><see langword="true"/> if the provided <paramref name="resolver"/> (or <see cref="Resolver"/> of this query if no resolver was provided) 
        /// determined the provided <paramref name="spec"/> could be resolved, <see langword="false"/> otherwise.</returns>
        public bool TryResolveLanguage(LanguageSpec spec, out LanguageRegistryEntry entry, ILanguageResolver resolver = null)
        {
            // Falls back to this query's Resolver; if that is also null, the next line throws.
            resolver ??= Resolver;
            // The resolver searches this query's own entries, so earlier filters limit what can be
            // resolved.
            return resolver.TryResolve(spec, this, out entry);
        }

        /// <summary>
        /// Attempts to resolve a langauge <i>entry</i> in the provided <paramref name="resolver"/> (or <see cref="Resolver"/> if no resolver was provided)
        /// that closely adheres to the if the provided <paramref name="spec"/>, or the <see cref="ICode.LanguageSpec"/> if no <paramref name="spec"/> was provided, or
        /// the latest persuasions expressed by this queries <see cref="m_entries"/> if the <see cref="ICode.LanguageSpec"/> is incomplete/indeterminate or
        /// no such language could be resolved using the <see cref="ICode.LanguageSpec"/>.
        /// </summary>
        /// <param name="icode">The <see cref="ICode"/> to use as the origin for the language spec.</param>
        /// <param name="entry">The language registry entry that was resolved, or <see langword="null"/> is the resolution failed.</param>
        /// <param name="resolver">The <see cref="ILanguageResolver"/> to use to conduct the resolution, 
        /// or empty to, by default, use the <see cref="Resolver"/> of this query.</param>
        /// <returns><see langword="true"/> if the provided <paramref name="resolver"/> (or <see cref="Resolver"/> of this query if no resolver was provided) 
        /// determined the provided <paramref name="icode"/> <see cref="ICode.LanguageSpec"/>, or the latest persuasions of this queries 
        /// <see cref="m_entries"/> if the <see cref="ICode.LanguageSpec"/> is incomplete/indeterminate or no such language could be resolved using the 
        /// <see cref="ICode.LanguageSpec"/>, could be resolved, <see langword="false"/> otherwise.
        /// </returns>
        public bool TryResolveLanguage(ICode icode, out LanguageRegistryEntry entry, ILanguageResolver resolver = null)
        {
            // Already-bound code skips resolution entirely; OfIdentity throws when its language is
            // not among this query's entries rather than returning false.
            if (icode is Code resolvedCode)
            {
                // Lookup is by family and version only, via the RegistryVersionedSpec comparison.
                entry = OfIdentity(resolvedCode.Language.Id);
                return true;
            }
            else if (TryResolveLanguage(icode.LanguageSpec, out entry, resolver))
                return true;
            else
            if (TryQuerySpec(icode, out var specified) &&
                TryResolveLanguage(specified, out entry, resolver))
                return true;
            else
            {
                // Reset because the failed TryResolveLanguage calls above may have left entry
                // assigned.
                entry = null;
                return false;
            }
        }
    }
}
