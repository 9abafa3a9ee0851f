namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// Contract for running script code; implementations also report each execution event and its
    /// frame through TraceFunction while the code runs.
    /// </summary>
    public interface IExecutor
    {
        /// <summary>
        /// Execute the code while regarding execution configurations.
        /// </summary>
        /// <param name="configs">The execution configurations</param>
        /// <param name="code">The code to execute</param>
        bool Execute(ExecConfigs configs, Code code);

        /// <summary>
        /// Restart all source code files
        /// </summary>
        /// <returns>True if restart was successful, otherwise false</returns>
        bool Restart();

        /// <summary>
        /// Delegate to fetch execution event and frame.
        /// </summary>
        TraceFunctionDelegate TraceFunction { get; set; }
    }

    /// <summary>
    /// Typed variant: the generic Execute narrows the accepted code type, while the untyped Execute
    /// from IExecutor stays available for plain Code.
    /// </summary>
    public interface IExecutor<TCode> : IExecutor where TCode : Code
    {
        /// <summary>
        /// Execute the code while regarding execution configurations.
        /// </summary>
        /// <param name="configs">The execution configurations</param>
        /// <param name="code">The code to execute</param>
        bool Execute(ExecConfigs configs, TCode code);
    }
}
