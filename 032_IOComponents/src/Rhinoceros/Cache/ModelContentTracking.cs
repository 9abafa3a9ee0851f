/*
 * Finds the Rhino model content that carries tracking records and groups it by cache name, content
 * type and branch. CollectTrackedContent scans the manifest, render materials, environments,
 * textures, standard views and page views. It reads each item's record through TryGetTrackInfo and
 * files the item with AddContent into a ContentCache keyed by the record's cache name.
 * ToContentType picks the table slot for each item. TryGetAuthority and FromId are separate
 * helpers: one builds the chain of owning Grasshopper instances, the other resolves a Guid against
 * the model.
 */
using System.Diagnostics;
using Grasshopper.Kernel;
using Rhino;
using Grasshopper.Kernel.Data;
using Grasshopper.Rhinoceros;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Render;
using static Grasshopper.Rhinoceros.ContentType;

namespace IOComponents.Rhinoceros.Cache;

internal static class ModelContentTracking
{
    /// <summary>
    /// Exact-type lookup used by ToContentType; RhinoObject subclasses other than LightObject
    /// itself are caught before this map is consulted.
    /// </summary>
    static readonly Dictionary<Type, ContentType> TypeMap = new()
    {
        {typeof(RhinoObject), Grasshopper.Rhinoceros.ContentType.Objects},        
        {typeof(LightObject), Lights},
        {typeof(InstanceDefinition), InstanceDefinitions},        
        {typeof(Layer), Layers},
        {typeof(Linetype), Linetypes},
        {typeof(HatchPattern), HatchPatterns},
        {typeof(DimensionStyle), AnnotationStyles},
        {typeof(SectionStyle), SectionStyles},
        {typeof(Material), Materials},
        {typeof(RenderMaterial), RenderMaterials},
        {typeof(RenderTexture), RenderTextures},
        {typeof(RenderEnvironment), RenderEnvironments},
        {typeof(RhinoView), Grasshopper.Rhinoceros.ContentType.Viewports },
        {typeof(RhinoPageView), Layouts},
    };

    public static bool TryGetAuthority(GH_Document document, IGH_InstanceDescription activeObject,
        out IList<Guid> authority)
    {
        // Filled in pairs of instance Guid then document Guid, innermost first; a component in a
        // top-level document yields [componentGuid, documentId].
        authority = new List<Guid>(2);

        while (activeObject is not null)
        {
            authority.Add(activeObject.InstanceGuid);
            authority.Add(document?.DocumentID ?? Guid.Empty);

            // Climbs to the enclosing document; a document with no owner ends the walk and returns
            // true, and a null document adds Guid.Empty and also returns true.
            if (document?.Owner is IGH_DocumentOwner owner)
            {
                document = owner.OwnerDocument();
                // If the owner is not an IGH_InstanceDescription this becomes null, the loop exits
                // and the method returns false with the partial list.
                activeObject = owner as IGH_InstanceDescription;
            }
            else
            {
                return true;
            }
        }

        return false;
    }

    public static object? FromId(RhinoDoc document, Guid guid)
    {
        // Lookup order is the manifest, then render content, then views, so the first match wins.
        object? content = document.Manifest.FindId(guid);

        if (content is null)
        {
            content = Rhino.Render.RenderContent.FromId(document, guid);

            if (content is null)
            {
                content = document.Views.Find(guid);
            }
        }

        return content;
    }
    
    public static bool TryGetTrackInfo(this object content, out ModelContentEnabler.TrackInfo record)
    { 
        record = default;
        // The record starts as default and is filled only by the enabler found for this content's
        // kind.
        return ModelContentEnabler.Of(content).TryGetTrackInfo(content, ref record);
    }

    public static void RemoveTracking(object content)
    {
        // Passing null as the record clears tracking for this content.
        ModelContentEnabler.Of(content).TrackContent(content, null);
    }

    public static bool IsTrackedBy(object content, string cacheName)
    {
        // Cache names match without regard to case, so "Bake" and "bake" are the same cache.
        return TryGetTrackInfo(content, out var record) &&
               string.Equals(record.CacheName, cacheName, StringComparison.OrdinalIgnoreCase);
    }


    internal static ContentType ToContentType(Type type)
    {
        // Any RhinoObject-derived type maps to Objects unless it is exactly LightObject, which
        // falls through to the map and becomes Lights.
        if (typeof(RhinoObject).IsAssignableFrom(type) && type != typeof(LightObject))
        {
            return Grasshopper.Rhinoceros.ContentType.Objects;
        }

        return TypeMap.TryGetValue(type, out var result) ? result : ContentType.None;
    }

    internal static void AddContent(Dictionary<string, ContentCache> sources, string id, ContentType type, int branch, object value, int secondary)
    {
        if (!sources.TryGetValue(id, out var reg))
        {
            // A new cache starts activated only when the id is exactly "{Purge}", compared
            // case-sensitively.
            sources.Add(id, reg = new ContentCache(id == "{Purge}"));
        }

        reg.Add(type, branch, value, secondary);
    }

    static void CollectModelComponents(Dictionary<string, ContentCache> sources, IEnumerable<ModelComponent> table, bool skipSecondaries)
    {
        foreach (var component in table)
        {
            var contentType = ToContentType(component.GetType());

            // Unmapped types and reference components are skipped, as is any item without a
            // tracking record.
            if (contentType != ContentType.None && !component.IsReference 
                && TryGetTrackInfo(component, out var record))
            {
                // With skipSecondaries set, only records whose Secondary is zero or negative are
                // kept.
                if (!skipSecondaries || record.Secondary <= 0)
                {
                    AddContent(sources, record.CacheName, contentType, record.Branch, component, record.Secondary);
                }
            }
        }
    }

    static void CollectRenderContent<T>(Dictionary<string, ContentCache> sources, IEnumerable<T> table, bool skipSecondaries)
        where T : RenderContent
    {
        // The content type is taken from T, not from each item's runtime type.
        var contentType = ToContentType(typeof(T));

        foreach (var content in table)
        {
            if (!content.IsReference() && TryGetTrackInfo(content, out var record))
            {
                if (!skipSecondaries || record.Secondary <= 0)
                {
                    AddContent(sources, record.CacheName, contentType, record.Branch, content, record.Secondary);
                }
            }
        }
    }

    static void CollectModelViews<T>(Dictionary<string, ContentCache> sources, IEnumerable<T> table, bool skipSecondaries)
        where T : RhinoView
    {
        var contentType = ToContentType(typeof(T));

        foreach (var content in table)
        {
            // Views have no reference check; only the tracking record and the secondary filter
            // decide.
            if (TryGetTrackInfo(content, out var record))
            {
                if (!skipSecondaries || record.Secondary <= 0)
                {
                    AddContent(sources, record.CacheName, contentType, record.Branch, content, record.Secondary);
                }
            }
        }
    }

    public static Dictionary<string, ContentCache> CollectTrackedContent(RhinoDoc document,
        bool skipSecondaries = true)
    {
        var sources = new Dictionary<string, ContentCache>();

        CollectModelComponents(sources, document.Manifest, skipSecondaries);
        CollectRenderContent(sources, document.RenderMaterials, skipSecondaries);
        CollectRenderContent(sources, document.RenderEnvironments, skipSecondaries);
        CollectRenderContent(sources, document.RenderTextures, skipSecondaries);
        CollectModelViews(sources, document.Views.GetStandardRhinoViews(), skipSecondaries);
        CollectModelViews(sources, document.Views.GetPageViews(), skipSecondaries);

        return sources;
    }

    /// <summary>
    /// Count is the number of branch keys across all types, not the number of stored items.
    /// </summary>
    [DebuggerDisplay("Count = {Count}")]
    public struct ContentCache
    {
        /// <summary>
        /// Table is indexed by the ContentType value cast to int, so every value passed to Add must
        /// be below this count.
        /// </summary>
        const int typeCount = 18;

        public bool Activated;
        /// <summary>
        /// Being a reference, this array is shared by copies of the struct, while Activated is
        /// copied per instance.
        /// </summary>
        public readonly SortedList<int, IList<(object, int)>>[] Table;

        public ContentCache(bool activated)
        {
            Activated = activated;

            Table = new SortedList<int, IList<(object, int)>>[typeCount];

            for (var i = 0; i < typeCount; i++)
            {
                Table[i] = new SortedList<int, IList<(object, int)>>();
            }
        }

        public int Count => Table.Sum(x => x.Count);

        /// <summary>
        /// Flattens by type slot first, then by ascending branch, keeping insertion order within a
        /// branch.
        /// </summary>
        IEnumerable<(object value, int secondary)> Records => Table.SelectMany(t=> t.Values.SelectMany(r => r));

        public IEnumerable<object> Primaries => Records.Where(r => r.secondary == 0).Select(r => r.value);
        /// <summary>
        /// Negative secondary values count as secondaries here, although the collectors keep them
        /// when skipping secondaries.
        /// </summary>
        public IEnumerable<object> Secondaries => Records.Where(r => r.secondary != 0).Select(r => r.value);

        public void Add(ContentType contentType, int branch, object value, int secondary)
        {
            IList<(object,int)>branches;

            // The branch list is created on first use; later adds to the same type and branch
            // append to it.
            if (!Table[(int)contentType].TryGetValue(branch, out branches!))
            {
                Table[(int)contentType].Add(branch, branches = new List<(object,int)>());
            }

            branches.Add((value, secondary));
        }

    }
}
