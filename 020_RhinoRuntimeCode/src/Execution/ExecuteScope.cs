/*
 * Scope for running code: the constructor calls BeginRun, Run executes with the same context, and
 * Dispose calls EndRun. Wrap it in a using block so EndRun follows.
 */
using System;

namespace Rhino.Runtime.Code.Execution
{
    public sealed class ExecuteScope : ContextScope<ExecuteContext>
    {
        public ExecuteScope(Code code, ExecuteContext context)
            : base(code, context)
        {
            code.BeginRun(context);
        }

        public void Run()
        {
            // Context can be null if the scope was built with a null context.
            if (Context == null)
                throw new Exception("Scope does not have a profile context");

            m_code.Run(Context);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
                m_code.EndRun(Context);
        }
    }
}
