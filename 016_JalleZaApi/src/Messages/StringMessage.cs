namespace JalleZa.Api.Messages
{
	/// <summary>
	/// An update with a text payload.
	/// </summary>
	public class StringMessage : IMessage
	{
		public EventType Event { get; set; }
		public string Value { get; set; }
	}
}
