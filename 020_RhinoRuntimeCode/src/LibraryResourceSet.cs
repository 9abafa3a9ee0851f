/*
 * A serializable, enumerable set of library resources, where each subclass defines how to build a
 * resource from a Uri and how to report changes. Resources can be added from a path, a Uri or an
 * instance. Add and Remove raise OnSetChanged only when the set actually changes. Lookups match a
 * resource by Id, or by a string compared against both Title and Uri. Reading merges into the
 * current contents, and an empty set writes nothing.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code
{
    public abstract class LibraryResourceSet<TResource> : ISerializable, IEnumerable<TResource>
        where TResource : LibraryResource
    {
        #region Members

        /// <summary>
        /// Duplicates are judged by the HashSet's equality for TResource.
        /// </summary>
        protected readonly HashSet<TResource> m_resources = new HashSet<TResource>();

        #endregion
        #region Creation and configuration

        protected abstract TResource Create(Uri resourceUri);

        #endregion
        #region Constructors

        protected LibraryResourceSet()
        {
            m_resources = new HashSet<TResource>();
        }
        protected LibraryResourceSet(IEnumerable<TResource> resources)
        {
            m_resources = new HashSet<TResource>(resources);
        }

        #endregion
        #region IEnumerable, IEnumerable<TResource>

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public IEnumerator<TResource> GetEnumerator() => m_resources.GetEnumerator();

        #endregion
        #region Add and Remove

        /// <summary>
        /// The path is turned into a Uri with ToUri and then goes through Create, the same as the
        /// Uri overload.
        /// </summary>
        public void Add(string resourcePath)
        {
            Add(Create(resourcePath.ToUri()));
        }
        public void Add(Uri resourceUri)
        {
            Add(Create(resourceUri));
        }
        public void Add(TResource resource)
        {
            // Adding a resource that is already present raises no event.
            if (m_resources.Add(resource))
            {
                OnSetChanged(new EventArgs(EventArgs.Kinds.Added, resource));
            }
        }
        
        public void Remove(Guid id)
        {
            // An unknown Id is a no-op with no event.
            if (Find(id) is { } resource)
            {
                Remove(resource);
            }
        }
        public void Remove(TResource resource)
        {
            if (m_resources.Remove(resource))
            {
                OnSetChanged(new EventArgs(EventArgs.Kinds.Removed, resource));
            }
        }

        protected abstract void OnSetChanged(EventArgs args);
        #endregion
        #region Contains and Find

        public bool Contains(Guid id)
        {
            return m_resources.Any(r => r.Id == id);
        }
        public bool Contains(string title)
        {
            // A title argument also matches a resource's Uri string, so Contains("file path") can
            // succeed even when the titles differ.
            return m_resources.Any(r => r.Title == title || r.Uri.ToString() == title);
        }
        public TResource Find(Guid id)
        {
            return m_resources.FirstOrDefault(r => r.Id == id);
        }
        public TResource Find(string title)
        {
            // If several resources match, which one is returned is unspecified, because a HashSet
            // has no defined order.
            return m_resources.FirstOrDefault(r => r.Title == title || r.Uri.ToString() == title);
        }
        #endregion
        #region Args

        public class EventArgs : System.EventArgs
        {
            public enum Kinds { Added, Removed }
            public Kinds Kind { get; }
            public TResource Resource { get; }

            public EventArgs(Kinds changeKind, TResource resource)
            {
                Kind = changeKind;
                Resource = resource;
            }
        }
        #endregion

        #region ISerializable

        public virtual void Read(IReader reader)
        {
            using var resourcesReader = reader.ToArray<TResource>();

            // Adds to the existing contents rather than replacing them, and raises no OnSetChanged
            // events. If no array is present, the set is left as it was.
            if (resourcesReader.TryReadArray(out var resources))
            {
                m_resources.UnionWith(resources);
            }
        }

        public virtual void Write(IWriter writer)
        {
            // An empty set writes nothing, and the matching Read then finds no array and leaves
            // its set unchanged.
            if (m_resources.Count == 0)
            {
                return;
            }

            using var resourcesWriter = writer.ToArray<TResource>();
            resourcesWriter.WriteArray(m_resources);
        }

        #endregion
    }
}
