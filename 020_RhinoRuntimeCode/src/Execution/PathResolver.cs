using System.Collections.Generic;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Represents a path resolver that composes multiple resolvers together, allowing
/// chaining through `Else` to fall back to subsequent resolvers.
/// </summary>
public abstract class PathResolver : IPathResolver
{
    protected List<IPathResolver> m_nexts = new List<IPathResolver>();

    /// <summary>
    /// Add an alternative <see cref="IPathResolver"/> in case the primary resolver does not find the item.
    /// </summary>
    /// <param name="next">Next resolver to use in case this one fails.</param>
    /// <returns>The top-level resolver with the next added.</returns>
    public IPathResolver Else(IPathResolver next)
    {
        // A null fallback is ignored rather than stored.
        if (next is not null)
            m_nexts.Add(next);

        // Returning this lets calls chain, so every Else adds to this same resolver's list and
        // fallbacks run in the order they were added.
        return this;
    }

    public virtual bool TryGet(string key, out string value)
    {
        value = null;

        foreach (var next in m_nexts)
        {
            // The first fallback that succeeds wins and later ones are never asked. If none
            // succeed, value stays null.
            if (next.TryGet(key, out value))
                return true;
        }

        return false;
    }
}
