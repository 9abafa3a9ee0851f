/*
 * Defines the exception raised when running code fails, and a family of narrower execution errors
 * built on it. ExecuteException carries an ExecuteTrace. When that trace has text, ToString and
 * StackTrace both return it in place of the usual .NET output, so a script-level traceback
 * replaces the host stack. Constructors without a trace use ExecuteTrace.Empty. The derived types
 * mostly fix a message. ParamConvertException builds its message from source and target type names
 * and prints null names as NULL. ParamConverterException offers checks that throw when a converter
 * is used in the wrong direction.
 */
using System;

using Rhino.Runtime.Code.Text;


namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// Represents errors that occur when attempting to executing code.
    /// </summary>
    public class ExecuteException : CodeException
    {
        public ExecuteTrace Trace { get; }
        /// <summary>
        /// Falls back to the base stack trace only when the trace text is null or empty.
        /// </summary>
        public override string StackTrace
        {
            get { return !string.IsNullOrEmpty(Trace.Text) ? ToString() : base.StackTrace; }
        }
        /// <summary>
        /// Reads through Trace, so it reflects the code reference of whatever trace the constructor
        /// received.
        /// </summary>
        public TextPosition Position { get { return Trace.Reference.Position; } }

        /// <summary>
        /// Creates a new <see cref="ExecuteException"/> exception.
        /// </summary>
        public ExecuteException(string message)
            : base(message)
        {
            Trace = ExecuteTrace.Empty;
        }
        public ExecuteException(string message, ExecuteTrace trace)
            : base(message)
        {
            Trace = trace;
        }
        public ExecuteException(string message, ExecuteTrace trace, Exception exception)
            : base(message, exception)
        {
            Trace = trace;
        }
        public ExecuteException(string message, Exception exception)
            : base(message, exception)
        {
            Trace = ExecuteTrace.Empty;
        }

        /// <summary>
        /// Determines whether this exception has a inner <see cref="CompileException"/>
        /// exception that can be retrieved.
        /// </summary>
        public bool TryGetCompileException(out CompileException exception)
        {
            // Only a direct inner CompileException counts. The out parameter is null when the
            // inner exception is absent or of another type.
            return (exception = (InnerException as CompileException)) != null;
        }

        public override string ToString()
        {
            if (!string.IsNullOrEmpty(Trace.Text))
                return Trace.Text;
            return base.ToString();
        }
    }

    /// <summary>
    /// Represents an exception that occurs when a code exits 
    /// with an exit code that is not <c>0</c>.
    /// </summary>
    public sealed class ExitException : ExecuteException
    {
        public int ExitCode { get; }

        /// <summary>
        /// Example: exit code 2 gives the message "Exit Exception (2)".
        /// </summary>
        public ExitException(int exitcode)
            : base(string.Format("Exit Exception ({0})", exitcode))
        {
            ExitCode = exitcode;
        }
        public ExitException(int exitcode, string message)
            : base(message)
        {
            ExitCode = exitcode;
        }
        public ExitException(int exitcode, string message, ExecuteTrace trace)
            : base(message, trace)
        {
            ExitCode = exitcode;
        }
    }

    public class InvalidBuildKindException : ExecuteException
    {
        /// <summary>
        /// The given kind is named first and the expected kind second, both through their ToString
        /// output.
        /// </summary>
        public InvalidBuildKindException(BuildKind expected, BuildKind given)
            : base(string.Format("\"{0}\" does not match expected kind of \"{1}\"", given, expected))
        {
        }
    }

    public class NoDebugControlsException : ExecuteException
    {
        public NoDebugControlsException()
            : base("Code does not have any debug controls assigned")
        {}
    }

    public class NoProfilerException : ExecuteException
    {
        public NoProfilerException()
            : base("Code does not have any profilers assigned")
        {}
    }

    public class MissingRunException : ExecuteException
    {
        /// <summary>
        /// Example: run 5 gives the message "Run 5 does not exist".
        /// </summary>
        public MissingRunException(int run)
            : base($"Run {run} does not exist")
        {}
    }

    public class ParamConverterException : ExecuteException
    {
        /// <summary>
        /// Throws unless direction is Incoming. The converter is dereferenced for its Id.Name only
        /// when throwing.
        /// </summary>
        public static void AssertIncoming(IParamValueConverter converter, ConvertDirection direction)
        {
            if (ConvertDirection.Incoming != direction)
            {
                throw new ParamConverterException(converter.Id.Name + " can only be used as input converter");
            }
        }

        /// <summary>
        /// Mirror of AssertIncoming: throws unless direction is Outgoing.
        /// </summary>
        public static void AssertOutgoing(IParamValueConverter converter, ConvertDirection direction)
        {
            if (ConvertDirection.Outgoing != direction)
            {
                throw new ParamConverterException(converter.Id.Name + " can only be used as output converter");
            }
        }

        public ParamConverterException(string message)
            : base(message)
        {
        }
    }

    public partial class ParamConvertException : ExecuteException
    {
        /// <summary>
        /// Keeps the name exactly as passed, which may be null; only the message substitutes NULL.
        /// </summary>
        public string FromTypeName { get; }
        public string ToTypeName { get; }

        /// <summary>
        /// Example: fromTypeName "int" with toTypeName null gives "Type conversion failed from int
        /// to NULL".
        /// </summary>
        public ParamConvertException(string fromTypeName, string toTypeName)
          : base("Type conversion failed from " + (fromTypeName ?? "NULL") +
                 " to " + (toTypeName ?? "NULL"))
        {
            FromTypeName = fromTypeName;
            ToTypeName = toTypeName;
        }

        /// <summary>
        /// The Type and converter overloads reduce to names. A type goes through GetTypeRepr, a
        /// converter supplies its TypeName, and a null argument becomes a null name.
        /// </summary>
        public ParamConvertException(string fromTypeName, Type toType)
          : this(fromTypeName, toType == null ? null : toType.GetTypeRepr())
        {
        }

        public ParamConvertException(string fromTypeName, IParamValueConverter converter)
          : this(fromTypeName, converter == null ? null : converter.TypeName)
        {
        }

        public ParamConvertException(Type fromType, Type toType)
          : this(fromType == null ? null : fromType.GetTypeRepr(),
                 toType == null ? null : toType.GetTypeRepr())
        {
        }

        public ParamConvertException(Type fromType, IParamValueConverter converter)
          : this(fromType == null ? null : fromType.GetTypeRepr(),
                 converter == null ? null : converter.TypeName)
        {
        }

        public ParamConvertException(ParamValue paramValue)
          : this(paramValue, paramValue.Converter)
        {
        }

        /// <summary>
        /// Builds the same message with a parameter prefix. For example, paramName "x" gives
        /// "Parameter "x" type conversion failed from ..." followed by the type names.
        /// </summary>
        public ParamConvertException(string paramName, string fromTypeName, string toTypeName)
          : base($"Parameter \"{paramName}\" " +
                 "type conversion failed from " + (fromTypeName ?? "NULL") +
                 " to " + (toTypeName ?? "NULL"))
        {
            FromTypeName = fromTypeName;
            ToTypeName = toTypeName;
        }

        public ParamConvertException(string paramName, string fromTypeName, Type toType)
          : this(paramName, fromTypeName, toType == null ? null : toType.GetTypeRepr())
        {
        }

        public ParamConvertException(string paramName, string fromTypeName, IParamValueConverter converter)
          : this(paramName, fromTypeName,
                 converter == null ? null : converter.TypeName)
        {
        }

        public ParamConvertException(string paramName, Type fromType, Type toType)
          : this(paramName, fromType == null ? null : fromType.GetTypeRepr(),
                 toType == null ? null : toType.GetTypeRepr())
        {
        }

        public ParamConvertException(string paramName, Type fromType, IParamValueConverter converter)
          : this(paramName,
                 fromType == null ? null : fromType.GetTypeRepr(),
                 converter == null ? null : converter.TypeName)
        {
        }

        public ParamConvertException(string paramName, ParamValue paramValue)
          : this(paramName, paramValue, paramValue.Converter)
        {
        }
    }

    public sealed class ParamTypeException : ExecuteException
    {
        public ParamTypeException(string message)
          : base(message)
        {}
    }
}
