using System.Text;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Represents a <see cref="MemoryStream"/> that can be reset between <see cref="Code.Run(Execution.RunContext)"/>
/// invocations.
/// </summary>
public class RunContextStream : MemoryStream
{
	/// <summary>
	/// Clears the underlying buffer.
	/// </summary>
	public virtual void Reset()
	{
		// Also moves Position back to zero, so the next write starts at the beginning.
		SetLength(0);
	}

	/// <summary>
	/// Chekcs if there is any contents in buffer and decodes it into a string.
	/// </summary>
	/// <returns></returns>
	public string GetContents()
	{
		if (Length > 0)
		{
			var buffer = GetBuffer();
			// GetBuffer returns the whole capacity, so decoding is limited to Length bytes.
			return Encoding.UTF8.GetString(buffer, 0, Convert.ToInt32(Length));
		}
		return string.Empty;
	}

	public override bool CanRead => false;

	// don't allow direct reading from console out
	public override int Read(byte[] buffer, int offset, int count)
	{
		return 0;
	}
}
