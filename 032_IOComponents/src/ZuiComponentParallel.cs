using System.Threading;

using GH_IO.Serialization;
using Grasshopper.Kernel;

namespace IOComponents
{
  /// <summary>
  /// A <see cref="ZuiComponent"/> whose work is done in three steps: the inputs are read into an
  /// instance, the instance is computed, and the outputs are written from it. The compute step
  /// reads nothing from the document access, so it can run apart from the solver; components
  /// pass <see cref="UseTasks"/> and <see cref="CancelToken"/> on to the host calls that can
  /// work in parallel.
  /// </summary>
  public abstract class ZuiComponentParallel<T> : ZuiComponent, IGH_TaskCapableComponent where T : class
  {
    protected ZuiComponentParallel(string name, string nickname, string description, string category, string subCategory)
      : base(name, nickname, description, category, subCategory) { }

    /// <summary>
    /// Whether the computation may use all processors. On by default.
    /// </summary>
    public bool UseTasks { get; set; } = true;

    CancellationTokenSource _cancellationSource;

    /// <summary>
    /// Cancelled when the solution is aborted or <see cref="RequestTaskCancellation"/> is called.
    /// </summary>
    protected CancellationToken CancelToken => _cancellationSource?.Token ?? OnPingDocument()?.AbortToken ?? CancellationToken.None;

    public void RequestTaskCancellation() => _cancellationSource?.Cancel();

    /// <summary>
    /// Reads the inputs of one iteration. Null means there is nothing to compute.
    /// </summary>
    protected abstract T GetInstance(IGH_DataAccess DA);

    /// <summary>
    /// Computes an instance.
    /// </summary>
    protected abstract void ComputeInstance(T instance);

    /// <summary>
    /// Writes the outputs of one iteration.
    /// </summary>
    protected abstract void SetInstance(IGH_DataAccess DA, T instance);

    protected override void BeforeSolveInstance()
    {
      _cancellationSource?.Dispose();
      _cancellationSource = CancellationTokenSource.CreateLinkedTokenSource(OnPingDocument()?.AbortToken ?? CancellationToken.None);
      base.BeforeSolveInstance();
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      var instance = GetInstance(DA);
      ComputeInstance(instance);
      SetInstance(DA, instance);
    }

    protected override void AfterSolveInstance()
    {
      using (_cancellationSource)
        _cancellationSource = null;

      base.AfterSolveInstance();
    }

    public override bool Write(GH_IWriter writer)
    {
      writer.SetBoolean("UseTasks", UseTasks);
      return base.Write(writer);
    }

    public override bool Read(GH_IReader reader)
    {
      if (reader.ItemExists("UseTasks"))
        UseTasks = reader.GetBoolean("UseTasks");
      return base.Read(reader);
    }
  }
}
