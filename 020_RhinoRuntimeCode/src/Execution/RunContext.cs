using System.Text;
using Rhino.Runtime.Code.Testing;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Represents a set of parameters for 
/// running a precompiled assembly by the runtime framework.
/// </summary>
public class RunContext : BuildContext
{
	/// <summary>
	/// Step ids passed to Profiler; LastRunTimeSpan and LastExecuteTimeSpan read them back.
	/// </summary>
	internal const int RUN_STEP = 1, EXEC_STEP = 2;

	// ReSharper disable once InconsistentNaming
	internal bool Inspected; // whether user code has been inspected

	public bool RecordDocumentUndo { get; set; }
	public bool AutoApplyParams { get; set; }

	/// <summary>
	/// Flag whether EndSolve() should be called upon each Code run.
	/// </summary>
	public bool ExclusiveStreams { get; set; }

	public ResetStreamPolicy ResetStreamsPolicy { get; set; } =
		ResetStreamPolicy.ResetToPreviousStream;

	/// <summary>
	/// Gets or sets the optional <see cref="Stream"/> acting as a data source for user code.
	/// </summary>
	public Stream InputStream { get; set; }

	/// <summary>
	/// Gets or sets the optional <see cref="Stream"/> acting as a source for event notifications.
	/// </summary>
	public Stream OutputStream { get; set; }

	/// <summary>
	/// Gets or sets the optional <see cref="Stream"/> acting as a source for error notifications.
	/// </summary>
	public Stream ErrorStream { get; set; }

	/// <summary>
	/// Gets the parallel <see cref="ContextParams">parameter set</see>
	/// only automatically assigned to user code parameter variables.
	/// </summary>
	public ContextParams Inputs { get; set; } =
		new(ConvertDirection.Incoming);

	/// <summary>
	/// Gets the parallel <see cref="ContextParams">parameter set</see>
	/// to process into <b>after</b> running <see cref="Code.Run(RunContext)"/> when
	/// <see cref="RunContext.AutoApplyParams"/> has been enabled.
	/// </summary>
	public ContextParams Outputs { get; set; } =
		new(ConvertDirection.Outgoing) { ResetOnConvertError = true };

	public bool HasInputStream => InputStream != null;
	public bool HasOutputStream => OutputStream != null;
	public bool HasErrorStream => ErrorStream != null;
	public bool HasIOStreams => HasInputStream || HasOutputStream || HasErrorStream;

	public TestCase TestCase { get; protected set; }

	/// <summary>
	/// Sets the case on this instance and returns it for chaining; no copy is made.
	/// </summary>
	public virtual RunContext WithTestCase(TestCase testCase)
	{
		TestCase = testCase;
		return this;
	}

	protected RunContext(
		BuildKind buildKind,
		bool defaultOutputStream,
		bool defaultErrorStream)
		: base(buildKind)
	{
		// CreateStreams is virtual and called from the constructor, so an override runs before the
		// derived constructor body has set its own fields.
		CreateStreams(defaultOutputStream, defaultErrorStream);
	}

	protected RunContext(
		BuildKind buildKind,
		string name,
		bool defaultOutputStream,
		bool defaultErrorStream)
		: base(buildKind, name)
	{
		CreateStreams(defaultOutputStream, defaultErrorStream);
	}

	protected RunContext(
		BuildKind buildKind,
		ContextIdentity contextId,
		bool defaultOutputStream,
		bool defaultErrorStream)
		: base(buildKind, contextId)
	{
		CreateStreams(defaultOutputStream, defaultErrorStream);
	}

	/// <summary>
	/// Both flags default to false, so no streams are created unless asked for.
	/// </summary>
	public RunContext(
		bool defaultOutputStream = default,
		bool defaultErrorStream = default)
		: this(
			BuildKind.Run,
			defaultOutputStream,
			defaultErrorStream)
	{
	}

	public RunContext(
		string name,
		bool defaultOutputStream = default,
		bool defaultErrorStream = default)
		: this(
			BuildKind.Run,
			name,
			defaultOutputStream,
			defaultErrorStream)
	{
	}

	public RunContext(
		ContextIdentity contextId,
		bool defaultOutputStream = default,
		bool defaultErrorStream = default)
		: this(
			BuildKind.Run,
			contextId,
			defaultOutputStream,
			defaultErrorStream)
	{
	}

	public RunContext(RunContext context)
		: base(context)
	{
		// Streams and TestCase are shared by reference with the source context; Inputs and Outputs
		// get new ContextParams built from the source's.
		ExclusiveStreams = context.ExclusiveStreams;
		ResetStreamsPolicy = context.ResetStreamsPolicy;
		InputStream = context.InputStream;
		OutputStream = context.OutputStream;
		ErrorStream = context.ErrorStream;
		RecordDocumentUndo = context.RecordDocumentUndo;
		AutoApplyParams = context.AutoApplyParams;
		Inputs = new(context.Inputs);
		Outputs = new(context.Outputs);
		TestCase = context.TestCase;
	}

	/// <summary>
	/// Neither of these constructors calls CreateStreams or copies run settings, so streams stay
	/// null and the other members keep their defaults.
	/// </summary>
	public RunContext(BuildContext context)
		: base(context)
	{
	}

	public RunContext(BuildOptions options)
		: base(options)
	{
	}

	/// <summary>
	/// Zero when metrics are off or no run step has been recorded.
	/// </summary>
	public TimeSpan LastRunTimeSpan =>
		CollectPerformanceMetrics
		&& Profiler.TryGetTimeSpan(RUN_STEP, out var span)
			? span : TimeSpan.Zero;

	public TimeSpan LastExecuteTimeSpan =>
		CollectPerformanceMetrics
		&& Profiler.TryGetTimeSpan(EXEC_STEP, out var span)
			? span : TimeSpan.Zero;

	/// <summary>
	/// Only sets streams for true flags; a false flag leaves the property as it is.
	/// </summary>
	protected virtual void CreateStreams(bool defaultOutputStream, bool defaultErrorStream)
	{
		if (defaultOutputStream)
			OutputStream = PlatformStream.CreateOutput();

		if (defaultErrorStream)
			ErrorStream = PlatformStream.CreateError();
	}

	/// <summary>
	/// Writes a value to the optionally associated <see cref="OutputStream"/>.
	/// </summary>
	/// <param name="value">The value to write.</param>
	public void Write(object value)
	{
		// With ExclusiveStreams off, output goes to Console and OutputStream is ignored; with it
		// on, text goes only to OutputStream and is dropped when none is set.
		if (ExclusiveStreams)
			TryWrite(value?.ToString() ?? string.Empty);
		else
			Console.Write(value);
	}

	/// <summary>
	/// Writes a string to the optionally associated <see cref="OutputStream"/>.
	/// </summary>
	/// <param name="value">The value to write.</param>
	public void Write(string value)
	{
		if (ExclusiveStreams)
			TryWrite(value ?? string.Empty);
		else
			Console.Write(value);
	}

	/// <summary>
	/// Writes a subarray of characters to the optionally associated
	/// <see cref="OutputStream"/>.
	/// </summary>
	/// <param name="buffer">The character array to write data from.</param>
	/// <param name="index">The character position in buffer at which to begin retrieving data.</param>
	/// <param name="count">The number of characters to write.</param>
	public void Write(char[] buffer, int index, int count)
	{
		if (ExclusiveStreams)
		{
			// Index and count are in characters; the byte count can be larger, e.g. "é" is one
			// char but two UTF-8 bytes.
			var bytes = Encoding.UTF8.GetBytes(buffer, index, count);
			TryWrite(bytes, 0, bytes.Length);
		}
		else
			Console.Write(buffer, index, count);
	}

	/// <summary>
	/// Writes out a formatted string to the optionally associated
	/// <see cref="OutputStream"/>, using the current culture's
	/// <see cref="IFormatProvider.GetFormat"/> implementation.
	/// </summary>
	/// <param name="format">The formatting directives.</param>
	/// <param name="arg">The object to format and write.</param>
	public void Write(string format, params object[] arg)
	{
		// Formats with the calling thread's culture, so 1.5 prints as "1,5" under a comma-decimal
		// culture.
		if (ExclusiveStreams)
			TryWrite(string.Format(
				Thread.CurrentThread.CurrentCulture,
				format,
				arg));
		else
			Console.Write(format, arg);
	}

	/// <summary>
	/// Writes a newline (<see cref="Environment.NewLine"/>) to the optionally associated
	/// <see cref="OutputStream"/>.
	/// </summary>
	public void WriteLine()
	{
		if (ExclusiveStreams)
			TryWriteLine();
		else
			Console.WriteLine();
	}

	/// <summary>
	/// Writes a value (<see cref="Environment.NewLine"/>) appended with a newline
	/// (<see cref="Environment.NewLine"/>) to the optionally associated
	/// <see cref="OutputStream"/>.
	/// </summary>
	/// <param name="value">The value to write.</param>
	public void WriteLine(object value)
	{
		// A null value is written as an empty string, then the line break.
		if (ExclusiveStreams)
			TryWriteLine(value?.ToString() ?? string.Empty);
		else
			Console.WriteLine(value);
	}

	/// <summary>
	/// Writes a value (<see cref="Environment.NewLine"/>) appended with a newline
	/// (<see cref="Environment.NewLine"/>) to the optionally associated
	/// <see cref="OutputStream"/>.
	/// </summary>
	/// <param name="value">The value to write.</param>
	public void WriteLine(string value)
	{
		if (ExclusiveStreams)
			TryWriteLine(value ?? string.Empty);
		else
			Console.WriteLine(value);
	}

	/// <summary>
	/// Writes a subarray of characters followed by a newline (<see cref="Environment.NewLine"/>)
	/// to the optionally associated <see cref="OutputStream"/>.
	/// </summary>
	/// <param name="buffer">The character array from which data is read.</param>
	/// <param name="index">The character position in buffer at which to begin retrieving data.</param>
	/// <param name="count">The number of characters to write.</param>
	public void WriteLine(char[] buffer, int index, int count)
	{
		if (ExclusiveStreams)
		{
			var bytes = Encoding.UTF8.GetBytes(buffer, index, count);
			TryWriteLine(bytes, 0, bytes.Length);
		}
		else
			Console.WriteLine(buffer, index, count);
	}

	/// <summary>
	/// Writes out a formatted string and a new line to the optionally associated
	/// <see cref="OutputStream"/>, using the current culture's
	/// <see cref="IFormatProvider.GetFormat"/> implementation.
	/// </summary>
	/// <param name="format"></param>
	/// <param name="arg">The formatting directives.</param>
	public void WriteLine(string format, params object[] arg)
	{
		if (ExclusiveStreams)
			TryWriteLine(string.Format(
				Thread.CurrentThread.CurrentCulture,
				format,
				arg));
		else
			Console.WriteLine(format, arg);
	}

	/// <summary>
	/// Attempt to write <paramref name="text"/> string to <see cref="OutputStream"/>.
	/// </summary>
	/// <param name="text"></param>
	/// <returns>True if run result was successfully written; otherwise false.</returns>
	public virtual bool TryWrite(string text)
	{
		// False when no stream is set or it cannot write; exceptions thrown by the stream still
		// propagate.
		return HasOutputStream && TryStreamWrite(OutputStream, text);
	}

	/// <summary>
	/// Attempt to write <paramref name="buffer"/> string to <see cref="OutputStream"/>.
	/// </summary>
	/// <param name="buffer"></param>
	/// <param name="offset"></param>
	/// <param name="count"></param>
	/// <returns>True if run result was successfully written; otherwise false.</returns>
	public virtual bool TryWrite(byte[] buffer, int offset, int count)
	{
		return HasOutputStream && TryStreamWrite(OutputStream, buffer, offset, count);
	}

	/// <summary>
	/// Attempt to write line break (<see cref="Environment.NewLine"/>) to
	/// <see cref="OutputStream"/>.
	/// </summary>
	/// <returns>True if run result was successfully written; otherwise false.</returns>
	public virtual bool TryWriteLine()
	{
		return HasOutputStream && TryStreamWriteLine(OutputStream);
	}

	/// <summary>
	/// Attempt to write <paramref name="text"/> to <see cref="OutputStream"/>.
	/// </summary>
	/// <param name="text"></param>
	/// <returns>True if run result was successfully written; otherwise false.</returns>
	public virtual bool TryWriteLine(string text)
	{
		return HasOutputStream && TryStreamWriteLine(OutputStream, text);
	}

	/// <summary>
	/// Attempt to write <paramref name="buffer"/> to <see cref="OutputStream"/>.
	/// </summary>
	/// <param name="buffer"></param>
	/// <param name="offset"></param>
	/// <param name="count"></param>
	/// <returns>True if run result was successfully written; otherwise false.</returns>
	public virtual bool TryWriteLine(byte[] buffer, int offset, int count)
	{
		return HasOutputStream && TryStreamWriteLine(OutputStream, buffer, offset, count);
	}

	/// <summary>
	/// Attempt to write an <paramref name="text"/> to <see cref="ErrorStream"/>.
	/// </summary>
	/// <param name="text"></param>
	/// <returns>True if output was successfully written; otherwise false.</returns>
	public virtual bool TryWriteError(string text)
	{
		// Unlike the Write methods, the error writers ignore ExclusiveStreams and never fall back
		// to Console.
		return HasErrorStream && TryStreamWrite(ErrorStream, text);
	}

	/// <summary>
	/// Attempt to write <paramref name="text"/> + line break (<see cref="Environment.NewLine"/>)
	/// to <see cref="ErrorStream"/>.
	/// </summary>
	/// <param name="text"></param>
	/// <returns>True if run result was successfully written; otherwise false.</returns>
	public virtual bool TryWriteErrorLine(string text)
	{
		return HasErrorStream && TryStreamWriteLine(ErrorStream, text);
	}

	/// <summary>
	/// Attempt to write the string result of <paramref name="exception"/> to
	/// <see cref="ErrorStream"/>.
	/// </summary>
	/// <param name="exception"></param>
	/// <returns>True if run result was successfully written; otherwise false.</returns>
	public virtual bool TryWriteException(Exception exception)
	{
		// A null exception throws instead of returning false.
		if (exception is null) throw new ArgumentNullException(nameof(exception));
		// Exception.ToString includes the type, message and stack trace.
		return TryWriteErrorLine(exception.ToString());
	}

	// static utilities
	protected static bool TryStreamWrite(
		Stream stream,
		byte[] buffer,
		int offset,
		int count)
	{
		if (stream is null) throw new ArgumentNullException(nameof(stream));
		if (!stream.CanWrite) return false;
		stream.Write(buffer, offset, count);
		// Flushed after every write so output is visible while user code is still running.
		stream.Flush();
		return true;
	}

	protected static bool TryStreamWrite(
		Stream stream,
		string text)
	{
		if (stream is null) throw new ArgumentNullException(nameof(stream));
		if (!stream.CanWrite) return false;
		// Encoding.UTF8.GetBytes emits no byte order mark, so successive writes concatenate
		// cleanly.
		var bytes = Encoding.UTF8.GetBytes(text);
		stream.Write(bytes, 0, bytes.Length);
		stream.Flush();
		return true;
	}

	protected static bool TryStreamWriteLine(
		Stream stream)
	{
		if (stream is null) throw new ArgumentNullException(nameof(stream));
		if (!stream.CanWrite) return false;
		// Environment.NewLine is "\r\n" on Windows, so a line break is two bytes there.
		var bytes = Encoding.UTF8.GetBytes(Environment.NewLine);
		stream.Write(bytes, 0, bytes.Length);
		stream.Flush();
		return true;
	}

	protected static bool TryStreamWriteLine(
		Stream stream,
		byte[] buffer,
		int offset,
		int count)
	{
		if (stream is null) throw new ArgumentNullException(nameof(stream));
		if (!stream.CanWrite) return false;
		// Writability was checked above, so the results of these calls are not inspected.
		TryStreamWrite(stream, buffer, offset, count);
		TryStreamWriteLine(stream);
		return true;
	}

	protected static bool TryStreamWriteLine(
		Stream stream,
		string text)
	{
		if (stream is null) throw new ArgumentNullException(nameof(stream));
		if (!stream.CanWrite) return false;
		TryStreamWrite(stream, text);
		TryStreamWriteLine(stream);
		return true;
	}
}
