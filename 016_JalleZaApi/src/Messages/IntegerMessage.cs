namespace JalleZa.Api.Messages
{
	/// <summary>
	/// An update about one item: its id.
	/// </summary>
	public class IntegerMessage : IMessage
	{
		public EventType Event { get; set; }
		public int Value { get; set; }
	}
}
