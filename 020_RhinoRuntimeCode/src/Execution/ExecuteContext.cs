/*
 * Execution context that adds optional input, output and error streams, plus input and output
 * parameter value sets, on top of the compile settings. It always uses the Run build kind.
 */
using System.IO;

namespace Rhino.Runtime.Code.Execution
{
    public class ExecuteContext : CompileContext
    {
        public Stream InputStream { get; set; }
        public Stream OutputStream { get; set; }
        public Stream ErrorStream { get; set; }

        public bool HasInputStream => InputStream != null;
        public bool HasOutputStream => OutputStream != null;
        public bool HasErrorStream => ErrorStream != null;
        /// <summary>
        /// True when at least one of the three streams is set.
        /// </summary>
        public bool HasIOStreams => HasInputStream || HasOutputStream || HasErrorStream;

        public ParamValueSet Inputs { get; set; } = new ParamValueSet();
        public ParamValueSet Outputs { get; set; } = new ParamValueSet();

        public ExecuteContext(string name = null) : base(name, BuildKind.Run) { }
    }
}
