namespace JalleZa.Api.Messages
{
	/// <summary>
	/// An update of the project's folder tree: the item and the folder it now sits in (null at the
	/// top).
	/// </summary>
	public class HierarchyMessage : IMessage
	{
		public EventType Event { get; set; }
		public int Id { get; set; }
		public int? ParentId { get; set; }
	}
}
