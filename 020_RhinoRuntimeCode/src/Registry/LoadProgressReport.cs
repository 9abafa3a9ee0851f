namespace Rhino.Runtime.Code.Registry
{
    ///<inheritdoc/>
  public class LoadProgressReport<TItemSpec> where TItemSpec : RegistrySpec
  {
    ///<inheritdoc/>
    public static LoadProgressReport<TItemSpec> GetComplete() => new LoadProgressReport<TItemSpec>(true);
    private readonly TItemSpec m_spec;

    ///<inheritdoc/>
    public TItemSpec Spec => m_spec;
    ///<inheritdoc/>
    public float Value { get; protected set; }
    ///<inheritdoc/>
    public bool IsComplete { get; }
    ///<inheritdoc/>
    public string Message { get; protected set; } = string.Empty;
    
    private LoadProgressReport(bool completed)
    {
      // The completion report carries no spec, so Spec is null for reference spec types.
      m_spec = default(TItemSpec);
      IsComplete = completed;
      // Only the completion marker reports 1; an incomplete report from this constructor keeps the
      // default 0.
      Value = IsComplete ? 1f : Value;
    }
    ///<inheritdoc/>
    public LoadProgressReport(TItemSpec spec, float value, string message)
    {
      m_spec = spec;
      Value = value;
      Message = message;
    }
    ///<inheritdoc/>
    public LoadProgressReport(LoadProgressReport<TItemSpec> progress)
    {
      // Copying keeps IsComplete, so a copy of the completion report reads as complete
      // and Value stays 1.
      m_spec = progress.Spec;
      IsComplete = progress.IsComplete;
      Value = progress.Value;
      Message = progress.Message;
    }
  }
}
