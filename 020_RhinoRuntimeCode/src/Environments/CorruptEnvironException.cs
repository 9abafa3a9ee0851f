using System;

namespace Rhino.Runtime.Code.Environments
{
	/// <summary>
	/// Corrupt environment exception
	/// </summary>
	public class CorruptEnvironException : EnvironException
	{
		/// <summary>
		/// Corrupt <see cref="IEnviron"/> identity information
		/// </summary>
		public IEnviron CorruptEnviron { get; }

		/// <summary>
		/// Create new <see cref="CorruptEnvironException"/> instance
		/// </summary>
		/// <param name="environ">Corrupted environment</param>
		public CorruptEnvironException(IEnviron environ) : this(environ, $"Environment \"{environ.Id}\" is corrupted") { }
		/// <summary>
		/// Create new <see cref="CorruptEnvironException"/> instance
		/// </summary>
		/// <param name="environ">Corrupted environment</param>
		/// <param name="message">Exception message</param>
		public CorruptEnvironException(IEnviron environ, string message) : base(message) 
		{
			// Every instance carries a non-null environment for handlers to inspect.
			if (null == environ) throw new ArgumentNullException(nameof(environ));
			CorruptEnviron = environ;
		}

		/// <summary>
		/// Create new <see cref="CorruptEnvironException"/> instance
		/// </summary>
		/// <param name="environ">Corrupted environment</param>
		/// <param name="message">Exception message</param>
		/// <param name="inner">Inner exception</param>
		public CorruptEnvironException(IEnviron environ, string message, Exception inner) : base(message, inner) 
		{
			// Same rule as the two-argument constructor: the environment must not be null.
			if (null == environ) throw new ArgumentNullException(nameof(environ));
			CorruptEnviron = environ;
		}
	}
}
