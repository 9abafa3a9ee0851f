namespace JalleZa.Api.Messages
{
	/// <summary>
	/// An update message from the server: the kind of change it reports.
	/// </summary>
	public interface IMessage
	{
		EventType Event { get; }
	}
}
