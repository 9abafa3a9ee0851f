using Eto.Forms;
namespace Commands.Commands.Layouts {
	/// <summary>
	/// Helper class to store all the relevant <see cref="Eto.Forms.TreeGridViewDragInfo"/> data to simplify drag handling
	/// </summary>
	internal class DragInfoHelper {
		/// <summary>
		/// Left at default values by the empty constructor, which leaves item and parent null and
		/// the index at zero.
		/// </summary>
		private readonly GridDragPosition m_position;
		private readonly object m_item;
		private readonly object m_parent;
		private readonly int m_childIndex;
		/// <summary>
		/// Empty constructor, will create an invalid <see cref="DragInfoHelper"/>
		/// </summary>
		public DragInfoHelper() { }
		/// <summary>
		/// Constructor that takes a <see cref="TreeGridViewDragInfo"/> object and stores all the relevant information
		/// </summary>
		/// <param name="info">The <see cref="TreeGridViewDragInfo"/> object to convert</param>
		public DragInfoHelper(TreeGridViewDragInfo info) {
			m_position = info.Position;
			m_item = info.Item;
			m_parent = info.Parent;
			m_childIndex = info.ChildIndex;
		}
		/// <summary>
		/// Implicit conversion operator to <see cref="DragInfoHelper"/>
		/// </summary>
		/// <param name="info">The input <see cref="TreeGridViewDragInfo"/> to convert to <see cref="DragInfoHelper"/></param>
		/// <returns>The converted <see cref="DragInfoHelper"/></returns>
		public static implicit operator DragInfoHelper(TreeGridViewDragInfo info) => new DragInfoHelper(info);
		/// <summary>
		/// Compare the current <see cref="DragInfoHelper"/> to the input <see cref="Eto.Forms.TreeGridViewDragInfo"/>
		/// </summary>
		/// <param name="info">The <see cref="Eto.Forms.TreeGridViewDragInfo"/> to compare to</param>
		/// <returns>The result of the comparison</returns>
		public bool CompareTo(TreeGridViewDragInfo info) {
			// Equality here means the same drop target: the position value matches, item and
			// parent are the same object references, and the child index matches. A new drag state
			// that differs in any of these counts as changed.
			bool same = m_position == info.Position;
			if (same)
				same = ReferenceEquals(m_item, info.Item);
			if (same)
				same = ReferenceEquals(m_parent, info.Parent);
			if (same)
				same = m_childIndex == info.ChildIndex;
			return same;
		}
	}
}
