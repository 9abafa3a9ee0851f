/*
 * Wraps one or more compiler diagnostics in an exception and turns them into execution traces for
 * reporting. Every constructor passes the fixed message "Compile Error" to the base and stores its
 * diagnostics in a Diagnosis. ToPythonExecuteException shapes the first diagnostic like a Python
 * SyntaxError traceback. ToExecuteException lists every diagnostic under a header line, and
 * ToString writes the message, the diagnostics and any inner exception as plain text. Both
 * conversions pass this exception as the inner exception of the ExecuteException they return, so
 * callers can reach it again through TryGetCompileException.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using Rhino.Runtime.Code.Diagnostics;


namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// Represents an exception that occurs as a result of compile issue(s).
    /// </summary>
    public class CompileException : CodeException
    {
        private const string COMPILE_ERROR = "Compile Error";
        private const string PY_SYNTAX_ERROR = "SyntaxError";

        public Diagnosis Diagnosis { get; }

        public CompileException(Diagnostic diagnostic)
            : base(COMPILE_ERROR)
        {
            Diagnosis = new Diagnosis(diagnostic);
        }
        public CompileException(Diagnostic diagnostic, Exception innerException)
            : base(COMPILE_ERROR, innerException)
        {
            Diagnosis = new Diagnosis(diagnostic);
        }

        public CompileException(IEnumerable<Diagnostic> diagnostics)
            : base(COMPILE_ERROR)
        {
            Diagnosis = new Diagnosis(diagnostics);
        }
        public CompileException(IEnumerable<Diagnostic> diagnostics, Exception innerException)
            : base(COMPILE_ERROR, innerException)
        {
            Diagnosis = new Diagnosis(diagnostics);
        }

        public ExecuteException ToPythonExecuteException()
        {
            List<ExecuteTraceLine> lines = new List<ExecuteTraceLine>();

            if (Diagnosis.Length > 0)
            {
                var diagnostic = Diagnosis.First();

                if (diagnostic != null && diagnostic.HasReference)
                {
                    var file_line = string.Format("  File \"{0}\", line {1}",
                                                  diagnostic.Reference.Uri,
                                                  diagnostic.Reference.Position);

                    var exception_message = "SyntaxError: " + diagnostic.Message;

                    lines.Add(ExecuteTraceLine.FromSourceLink(file_line, string.Empty, diagnostic.Reference, false));
                    lines.Add(ExecuteTraceLine.FromException(exception_message, PY_SYNTAX_ERROR, diagnostic.Message));

                    // The exception message carries the SyntaxError prefix. The trace itself
                    // points at an empty code reference, because the link to the source sits on
                    // its first line instead.
                    return new ExecuteException(exception_message, new ExecuteTrace(CodeReference.Empty, lines), this);
                }
            }

            lines.Add(ExecuteTraceLine.FromException(PY_SYNTAX_ERROR, PY_SYNTAX_ERROR, string.Empty));

            return new ExecuteException(PY_SYNTAX_ERROR, new ExecuteTrace(CodeReference.Empty, lines), this);
        }

        /// <summary>
        /// The header line joins the type name and the exception message. Each diagnostic then adds
        /// one line: a source link reading '&lt;message&gt; in &lt;uri&gt;: line &lt;position&gt;'
        /// when it has a reference, or its plain message text when it does not.
        /// </summary>
        public ExecuteException ToExecuteException()
        {
            string exType = nameof(CompileException);
            string exMsg = Message;

            var lines = new List<ExecuteTraceLine>()
            {
                ExecuteTraceLine.FromException(exType + ": " + exMsg, exType, exMsg)
            };

            foreach (var error in Diagnosis)
            {
                if (error.HasReference)
                {
                    string line = string.Format("{0} in {1}: line {2}",
                                                error.Message,
                                                error.Reference.Uri,
                                                error.Reference.Position);
                    lines.Add(ExecuteTraceLine.FromSourceLink(line, string.Empty, error.Reference, false));
                }
                else
                {
                    lines.Add(ExecuteTraceLine.FromText(error.Message));
                }
            }

            return new ExecuteException(exMsg, new ExecuteTrace(CodeReference.Empty, lines), this);
        }

        public override string ToString()
        {
            var text = new StringBuilder();
            text.AppendLine(Message);

            foreach (var d in Diagnosis)
            {
                text.AppendLine(d.ToString());
            }

            // The inner exception's full text comes last, after every diagnostic.
            if (InnerException != null)
            {
                text.AppendLine(InnerException.ToString());
            }

            return text.ToString();
        }
    }
}
