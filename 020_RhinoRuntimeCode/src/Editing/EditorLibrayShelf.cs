/*
 * Library shelf specialized to editor library paths and entries, passing everything straight to
 * the base.
 */
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Editing
{
	public class EditorLibrayShelf : LibraryShelf<EditorLibraryPath, EditorLibraryEntry>
	{
		public EditorLibrayShelf(EditorLibraryPath path, IEnumerable<EditorLibraryPath> paths, IEnumerable<EditorLibraryEntry> codes) : base(path, paths, codes)
		{
		}
	}
}
