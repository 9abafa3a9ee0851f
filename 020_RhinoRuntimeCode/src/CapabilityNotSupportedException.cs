/*
 * Exception raised when a requested capability is unsupported, with the usual empty, message-only
 * and message-plus-inner-exception constructors.
 */
using System;

namespace Rhino.Runtime.Code
{
	public class CapabilityNotSupportedException : CodeException
	{
		public CapabilityNotSupportedException()
		{
		}

		public CapabilityNotSupportedException(string message) : base(message)
		{
		}

		public CapabilityNotSupportedException(string message, Exception inner) : base(message, inner)
		{
		}
	}
}
