namespace Rhino.Runtime.Code.Execution.Profiling
{
  /// <summary>
  /// Initializer for queries.
  /// </summary>
  public abstract class Query : IQuery
  {
    /// <inheritdoc />
    public abstract QueryIdentity Id { get; }

    /// <inheritdoc />
    public abstract IMeasure[] RequiredMeasures { get; }

    /// <inheritdoc />
    public IQueryResult Result { get; set; } = EmptyQueryResults.Empty;
    /// <inheritdoc />
    public abstract bool CanView<TControl>();

    /// <inheritdoc />
    public abstract IQueryViewContext<TControl>
      View<TControl>(QueryViewOptions options, QueryViewFilters filters, QueryViewTheme theme);

    /// <inheritdoc />
    public virtual void ComputeMetrics()
    {
    }
    /// <inheritdoc />
    public virtual void ResetMetrics()
    {
    }
  }
}
