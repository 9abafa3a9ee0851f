/*
 * Holds profiler queries keyed by their identity, together with the registry of measures those
 * queries can require. Register adds each query id once and logs it. WherePasses and OfType build
 * a new registry from the matching queries, and every filtered registry is handed the same
 * Measures instance instead of a new one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Registry;

namespace Rhino.Runtime.Code.Execution.Profiling
{
  /// <summary>
  /// The profiler query registry, with the measures the queries can require.
  /// </summary>
  public sealed class QueryRegistry : SimpleRegistry<IQuery, QueryIdentity, QuerySpec, QueryRegistry>
  {
    /// <inheritdoc />
    public QueryRegistry()
    {
    }

    /// <summary>
    /// The Measures initializer runs first and creates a new registry; this assignment then
    /// replaces it with the shared one.
    /// </summary>
    private QueryRegistry(IDictionary<QueryIdentity, IQuery> registry, MeasureRegistry measures) : base(registry)
    {
      Measures = measures;
    }

    /// <summary>
    /// Gets measures: the built-in ones and those registered since.
    /// </summary>
    public MeasureRegistry Measures { get; } = new MeasureRegistry();

    /// <inheritdoc />
    public override void Register(IQuery query)
    {
      // Ids are unique: registering a second query with an id already present throws before
      // anything changes.
      if (m_registry.ContainsKey(query.Id))
        throw new AlreadyRegisteredException($"Query with id {query.Id} is already registered");

      m_registry[query.Id] = query;
      RhinoCode.Logger.Info($"Query Registered: {query.Id}");
      OnRegistered(query);
    }

    /// <inheritdoc />
    public override QueryRegistry WherePasses(QuerySpec querySpec)
    {
      if (querySpec is null)
        throw new ArgumentNullException(nameof(querySpec));

      // Matching looks at the query's Id only, through the spec's Matches.
      return new QueryRegistry(m_registry.Values.Where(q => querySpec.Matches(q.Id)).ToDictionary(s => s.Id), Measures);
    }

    /// <inheritdoc />
    public override QueryRegistry WherePasses(Func<IQuery, bool> predicate)
    {
      if (predicate is null)
        throw new ArgumentNullException(nameof(predicate));

      return new QueryRegistry(m_registry.Values.Where(q => predicate(q)).ToDictionary(s => s.Id), Measures);
    }

    /// <inheritdoc />
    public override QueryRegistry OfType<T>()
    {
      // The is T test checks the runtime type, so queries of types derived from T are kept too.
      return new QueryRegistry(m_registry.Values.Where(q => q is T).ToDictionary(s => s.Id), Measures);
    }
  }
}
