using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Registry;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Rhino.Runtime.Code.Languages
{
    /// <summary>
    /// Non-generic form whose filter methods all return this type.
    /// </summary>
    public class LanguageRegistryQuery : LanguageRegistryQuery<LanguageRegistryEntryQuery>
    {
        /// <summary>
        /// No registry dictionary is passed here, so m_registry depends on the base parameterless
        /// constructor.
        /// </summary>
        public LanguageRegistryQuery(ILanguageResolver resolver) : base(new LanguageRegistryEntryQuery(resolver))
        {
        }
        /// <summary>
        /// Constructs a new query with a registry and initial collection.
        /// </summary>
        /// <param name="registry">The registry to query this query set against.</param>
        /// <param name="entries">The entries whose satisfaction filters this query.</param>
        /// <param name="resolver">The <see cref="ILanguageResolver"/> used by default in resolutions.</param>
        public LanguageRegistryQuery(ILanguageResolver resolver, IDictionary<LanguageIdentity, ILanguage> registry, IEnumerable<LanguageRegistryEntry> entries) : base(registry, new LanguageRegistryEntryQuery(resolver, entries))
        {
        }
    }

    /// <summary>
    /// A fluent API constructed against a designated runtime for the express purpose of constructing instances of the 
    /// runtime using fluent design methods.
    /// </summary>
    public class LanguageRegistryQuery<TEntrySet> : DictionaryRegistryVersionedQuery<ILanguage, LanguageIdentity, LanguageSpec, LanguageRegistryQuery> where TEntrySet : LanguageRegistryEntryQuery
    {
        /// <summary>
        /// Entry query used for resolution and specifier opinions; filtering languages never
        /// narrows it.
        /// </summary>
        protected readonly TEntrySet m_entries;

        public LanguageRegistryQuery(IDictionary<LanguageIdentity, ILanguage> registry, TEntrySet entries) : base(registry) => m_entries = entries;
        /// <summary>
        /// Constructs a new query.
        /// </summary>
        /// <param name="entries">The entries whose satisfaction filters this query.</param>
        public LanguageRegistryQuery(TEntrySet entries) => m_entries = entries;
        /// <summary>
        /// Returns a query informed by this one, but restricted to only registered languages whose identifier satisfies the provided specification.
        /// </summary>
        /// <param name="query">The <see cref="LanguageSpec"/> used to restrict which languages should be included.</param>
        /// <returns>The new query informed by this one.</returns>
        public override LanguageRegistryQuery WherePasses(LanguageSpec query)
        {
            if (query == null) { throw new ArgumentNullException(nameof(query)); }
            // Only the language dictionary is filtered; m_entries is passed unchanged, so
            // resolution still sees all entries and may pick a language that OfIdentity cannot
            // find here.
            return new LanguageRegistryQuery(m_entries.Resolver,
                m_registry.Values.Where(l => query.Matches(l.Id)).ToDictionary(l => l.Id),
                    m_entries
            );
        }
        /// <summary>
        /// Returns a query informed by this one, but restricted to only languages that pass a predicate.
        /// </summary>
        /// <param name="predicate">The test to restrict which languages should be included.</param>
        /// <returns>The new query informed by this one.</returns>
        public override LanguageRegistryQuery WherePasses(Func<ILanguage, bool> predicate)
        {
            if (predicate == null) { throw new ArgumentNullException(nameof(predicate)); }
            // Returns the non-generic type even when TEntrySet is a subclass, so a narrower entry
            // query type is lost after the first filter.
            return new LanguageRegistryQuery(m_entries.Resolver,
                    m_registry.Values.Where(predicate).ToDictionary(l => l.Id),
                    m_entries
            );
        }
        /// <summary>
        /// Returns a query informed by this one, but restricted to only languages of a specific subtype.
        /// </summary>
        /// <typeparam name="T">The subtype of the language runtime.</typeparam>
        /// <returns>The new query informed by this one.</returns>
        public override LanguageRegistryQuery OfType<T>() => new LanguageRegistryQuery(m_entries.Resolver,
                    m_registry.Values.Where(l => l is T).ToDictionary(l => l.Id),
                    m_entries
            );
        /// <summary>
        /// Returns a query informed by this one, but restricted to only language runtimes whose capabilities include the ability to execute.
        /// </summary>
        /// <returns>The new query informed by this one.</returns>
        public virtual LanguageRegistryQuery WhereExecuteCapable() => new LanguageRegistryQuery(
                m_entries.Resolver,
                m_registry.Values.Where(l => l.Capabilities.CanExecute).ToDictionary(l => l.Id),
                    m_entries
            );
        /// <summary>
        /// Returns a query informed by this one, but restricted to only language runtimes whose capabilities include the ability to be traced.
        /// </summary>
        /// <returns>The new query informed by this one.</returns>
        public virtual LanguageRegistryQuery WhereTraceCapable() => new LanguageRegistryQuery(
                m_entries.Resolver,
                m_registry.Values.Where(l => l.Capabilities.CanExecute && l.Capabilities.CanTrace).ToDictionary(l => l.Id),
                m_entries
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
            // With no opinions the result is LanguageSpec.Any, which DefaultLanguageResolver
            // refuses to resolve.
            var opinions = QuerySpecs(code);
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
            spec = null;
            var opinions = QuerySpecs(code);
            if (opinions.Any())
            {
                spec = opinions.Max();
                return true;
            }
            return false;
        }
        /// <summary>
        /// Runs this query against code to express an opinion about whatever spec it should follow, returning each opinion as a collection.
        /// In essence, the entries of this query are used to query <paramref name="code"/>.
        /// </summary>
        /// <param name="code">The <see cref="ICode"/> to run the query against.</param>
        /// <returns>The specs that were formed.</returns>
        protected IEnumerable<LanguageSpec> QuerySpecs(ICode code)
        {
            // At most one opinion, already the maximum chosen by m_entries.TryQuerySpec.
            var opinions = new HashSet<LanguageSpec>();

            // The entry query also calls TryRead, so deferred code is asked to read twice.
            if (code is ICodeDeferred deferred)
                deferred.TryRead();

            if (m_entries.TryQuerySpec(code, out var spec))
                opinions.Add(spec);
            return opinions;
        }
        /// <summary>
        /// Sets a language registry culture.
        /// </summary>
        /// <param name="culture">The <see cref="CultureInfo"/> to set the registry language culture to.</param>
        public void SetCulture(CultureInfo culture)
        {
            // Stops at the first language whose runtime throws; languages already updated keep the
            // new culture.
            foreach (var language in m_registry.Values)
            {
                language.Runtime.CurrentCulture = culture;
            }
        }
        /// <summary>
        /// Attempts to set the provided language registry culture to the provided 
        /// <paramref name="culture"/>.
        /// </summary>
        /// <param name="culture">The <see cref="CultureInfo"/> to set the registry language culture to.</param>
        /// <returns><see langword="true"/> if the operation completed successfully. Writes to the log if the value has not been set.</returns>
        public bool TrySetCulture(CultureInfo culture)
        {
            try
            {
                SetCulture(culture);
                return true;
            }
            catch (Exception ex)
            {
                // Any failure is logged and reported as false instead of propagating, including a
                // partial update.
                RhinoCode.Logger.Error($"Error setting language culture to {culture} | {ex}");
                return false;
            }
        }
        /// <summary>
        /// Reads from the global RhinoCode.Languages, not this query's registry, so filters applied
        /// to this query have no effect here.
        /// </summary>
        public IEnumerable<CompileReference> GetRuntimeReferences(LanguageSpec spec, TargetFramework framework)
        {
            var language = RhinoCode.Languages.QueryLatest(spec);
            // With no matching language the sequence is empty instead of throwing.
            if (language != null)
            {
                foreach (var runtimeRef in language.Runtime.GetReferences(framework))
                    yield return runtimeRef;
            }
        }
        public bool TryResolveLanguage(LanguageSpec spec, out ILanguage language, ILanguageResolver resolver = null)
        {
            // Falls back to the entry query's Resolver; a null one throws here.
            resolver ??= m_entries.Resolver;
            language = null;
            if (resolver.TryResolve(spec, m_entries, out var entry))
            {
                // The resolved entry may have no language left in this filtered registry; that
                // case reports false.
                language = OfIdentity(entry.Id);
                if (language is null) { return false; }
                return true;
            }
            return false;
        }

        public bool TryResolveLanguage(ICode icode, out ILanguage language, ILanguageResolver resolver = null)
        {
            // Bound code returns its language directly, even if this query's filters would exclude
            // it.
            if (icode is Code resolvedCode)
            {
                language = resolvedCode.Language;
                return true;
            }
            else if (TryResolveLanguage(icode.LanguageSpec, out language, resolver))
                return true;
            else if (TryQuerySpec(icode, out var specified) && TryResolveLanguage(specified, out language, resolver))
                return true;

            // Reset since a failed attempt above may have assigned language.
            language = null;
            return false;
        }
    }
}
