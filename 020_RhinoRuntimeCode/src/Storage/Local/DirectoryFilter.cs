/*
 * A directory file-pattern filter; Any uses the match-all pattern.
 */
using System;
namespace Rhino.Runtime.Code.Storage.Local;

public sealed class DirectoryFilter : ILibraryFilter
{
	public bool IsAny { get; } = true;

	public string Filter { get; } = "*.*";

	public static DirectoryFilter Any { get; } = new DirectoryFilter();

	private DirectoryFilter()
	{
	}

	public DirectoryFilter(string filter)
	{
		if (string.IsNullOrEmpty(filter))
		{
			throw new ArgumentNullException("filter");
		}
		// Only the exact text "*.*" counts as matching everything.
		IsAny = filter == "*.*";
		Filter = filter;
	}
}
