namespace JalleZa.Api.Messages
{
	/// <summary>
	/// An update that carries nothing but its kind.
	/// </summary>
	public class VoidMessage : IMessage
	{
		public EventType Event { get; set; }
	}
}
