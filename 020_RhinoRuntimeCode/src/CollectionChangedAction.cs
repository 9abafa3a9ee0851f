namespace Rhino.Runtime.Code
{
	/// <summary>
	/// Represents the type of action a object collection changed by.
	/// </summary>
	public enum CollectionChangedAction
	{
		/// <summary>
		/// Something was added to the collection.
		/// </summary>
		Add,

		/// <summary>
		/// Something was removed from the collection.
		/// </summary>
		Remove,

		/// <summary>
		/// Something was replaced in the collection.
		/// </summary>
		Replace,

		/// <summary>
		/// Something was updated in the collection.
		/// </summary>
		Update,

		/// <summary>
		/// An item at an index was set.
		/// </summary>
		Set,

		/// <summary>
		/// The collection was changed significantly that changes beyond a single element occurred.
		/// </summary>
		Reset,
	}
}
