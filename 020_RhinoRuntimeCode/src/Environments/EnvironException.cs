using System;

namespace Rhino.Runtime.Code.Environments
{
	/// <summary>
	/// Environment Exception
	/// </summary>
	public class EnvironException : Exception
	{
		/// <summary>
		/// Create new <see cref="EnvironException"/> instance
		/// </summary>
		public EnvironException() { }
		/// <summary>
		/// Create new <see cref="EnvironException"/> instance
		/// </summary>
		/// <param name="message">Exception message</param>
		public EnvironException(string message) : base(message) { }
		/// <summary>
		/// Create new <see cref="EnvironException"/> instance
		/// </summary>
		/// <param name="message">Exception message</param>
		/// <param name="inner">Inner exception</param>
		public EnvironException(string message, Exception inner) : base(message, inner) { }
	}
}
