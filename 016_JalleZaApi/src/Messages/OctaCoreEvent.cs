namespace JalleZa.Api.Messages
{
	/// <summary>
	/// Handler of one kind of update message.
	/// </summary>
	public delegate void OctaCoreEvent<in T>(T message);
}
