/*
 * Holds an update's raw fields together with the exception raised while handling it.
 */
using System;

namespace JalleZa.Api
{
	public class RawMessage
	{
		public int Type { get; set; }
		public int? Project { get; set; }
		public string Message { get; set; }
		public Exception Exception { get; set; }
	}
}
