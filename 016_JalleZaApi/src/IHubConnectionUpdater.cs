namespace JalleZa.Api
{
	/// <summary>
	/// Takes the real-time connection's id, so requests it sends can name the connection they come
	/// from.
	/// </summary>
	public interface IHubConnectionUpdater
	{
		string ConnectionId { get; set; }
	}
}
