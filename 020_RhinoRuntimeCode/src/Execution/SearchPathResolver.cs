/*
 * Turns a relative file name into an absolute path by checking each search directory in order and
 * returning the first existing file; when none match, the fallback resolvers added through Else
 * are tried.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Rhino.Runtime.Code.Execution;

public class SearchPathResolver : PathResolver
{
    protected readonly string[] m_paths;

    public SearchPathResolver(string searchPath)
    {
        m_paths = new string[] { searchPath };
    }

    public SearchPathResolver(IEnumerable<string> searchPaths)
    {
        m_paths = searchPaths.ToArray();
    }

    public override bool TryGet(string key, out string value)
    {
        value = null;

        if (string.IsNullOrEmpty(key))
            return false;

        if (m_paths.Length is 0)
            return false;

        foreach (var path in m_paths)
        {
            // A rooted key makes Combine ignore the search directory, so an absolute key is
            // checked as given.
            var locatedFile = Path.Combine(path, key);
            var fullPath = Path.GetFullPath(locatedFile);

            if (File.Exists(fullPath))
            {
                value = fullPath;
                return true;
            }
        }

        // Only reached after every search directory misses.
        return base.TryGet(key, out value);
    }
}
