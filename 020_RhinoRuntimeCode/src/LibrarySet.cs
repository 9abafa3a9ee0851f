using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code
{
    /// <summary>
    /// Represents a collection of libraries.
    /// </summary>
    /// <typeparam name="TLibrary">The type of the library.</typeparam>
    public abstract class LibrarySet<TLibrary> : ISerializable, IEnumerable<TLibrary>
        where TLibrary : ILibrary
    {
        #region Event args

        /// <summary>
        /// Represents <see cref="LibrarySet{TLibrary}" /> event arguments.
        /// </summary>
        /// <seealso cref="System.EventArgs" />
        public class EventArgs : System.EventArgs
        {
            /// <summary>
            /// Represents the reason of the event.
            /// </summary>
            public enum Kinds
            {
                /// <summary>
                /// A library has been added.
                /// </summary>
                Added = 0,

                /// <summary>
                /// A library has been removed.
                /// </summary>
                Removed = 1,

                /// <summary>
                /// The whole set has been reset.
                /// </summary>
                Reset = 2,

                /// <summary>
                /// A library has been changed.
                /// </summary>
                Changed = 3,
            }

            /// <summary>
            /// The reason of change
            /// </summary>
            public Kinds Kind { get; }

            /// <summary>
            /// The library that caused the change.
            /// </summary>
            public TLibrary Library { get; }

            /// <summary>
            /// Initializes a new instance of the <see cref="EventArgs" /> class.
            /// </summary>
            /// <param name="changeKind">Kind of the change.</param>
            /// <param name="library">The library that caused the change.</param>
            public EventArgs(Kinds changeKind, TLibrary library)
            {
                Kind = changeKind;
                Library = library;
            }
        }

        #endregion

        /// <summary>
        /// The internal libraries
        /// </summary>
        protected HashSet<TLibrary> m_libraries;

        /// <summary>
        /// The internal events flag
        /// </summary>
        protected bool m_events;

        /// <summary>
        /// The internal events filter source
        /// </summary>
        protected LibraryEventFilter m_eventsFilter;

        /// <summary>
        /// Gets the count.
        /// </summary>
        /// <value>
        /// The count.
        /// </value>
        public int Count => m_libraries.Count;

        /// <summary>
        /// Gets or sets the events.
        /// </summary>
        /// <value>
        /// If set to <c>true</c> this instance enabled sending node events.
        /// </value>
        public bool Events
        {
            get { return m_events; }
            set
            {
                // Every library is resubscribed, so each library's own Events flag and the Changed
                // handler follow the new value. Unsubscribing first keeps the handler from being
                // attached twice.
                m_events = value;

                foreach (TLibrary library in m_libraries)
                {
                    ResubscribeLibrary(library);
                }
            }
        }

        /// <summary>
        /// Gets or sets the events filter.
        /// </summary>
        /// <value>
        /// Where to send events to.
        /// </value>
        public LibraryEventFilter EventsFilter
        {
            get { return m_eventsFilter; }
            set
            {
                m_eventsFilter = value;

                foreach (TLibrary library in m_libraries)
                {
                    // The filter is pushed to existing libraries here. Libraries added later get
                    // it in SubscribeLibrary.
                    library.EventsFilter = m_eventsFilter;
                }
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="LibrarySet{TLibrary}" /> class.
        /// </summary>
        [DataConstructor]
        protected LibrarySet()
        {
            m_libraries = new HashSet<TLibrary>();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="LibrarySet{TLibrary}" /> class.
        /// </summary>
        /// <param name="libraries">The libraries.</param>
        protected LibrarySet(IEnumerable<TLibrary> libraries)
        {
            // Libraries passed here are not subscribed, and no event is raised. Duplicates
            // collapse under the library's own equality.
            m_libraries = new HashSet<TLibrary>(libraries);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="LibrarySet{TLibrary}" /> class.
        /// </summary>
        /// <param name="librarySet">The library set.</param>
        protected LibrarySet(LibrarySet<TLibrary> librarySet) : this((IEnumerable<TLibrary>)librarySet)
        {
            // The flags are copied after the set is built, so the source's libraries are not
            // subscribed to this set's handler.
            m_events = librarySet.m_events;
            m_eventsFilter = librarySet.m_eventsFilter;
        }

        #region Methods

        /// <summary>
        /// Adds the specified library.
        /// </summary>
        /// <param name="library">The library.</param>
        /// <returns>
        /// <c>true</c> if the collection did not already contain the specified element; <c>false</c> otherwise.
        /// </returns>
        public virtual bool Add(TLibrary library)
        {
            // An Added event is raised only for a library not already present. A duplicate returns
            // false silently.
            if (m_libraries.Add(library))
            {
                OnLibraryAdded(library);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Removes the specified library.
        /// </summary>
        /// <param name="library">The library.</param>
        /// <returns>
        /// <c>true</c> if element is successfully removed; <c>false</c> otherwise.
        /// </returns>
        public virtual bool Remove(TLibrary library)
        {
            // A Removed event is raised only if the library was in the set.
            if (m_libraries.Remove(library))
            {
                OnLibraryRemoved(library);
                return true;
            }

            return false;
        }

        /// <summary>
        /// Sets the specified libraries.
        /// </summary>
        /// <param name="libraries">The libraries to set.</param>
        public virtual void Set(IEnumerable<TLibrary> libraries)
        {
            // The signature is taken before clearing, so Reset is raised only when the content
            // actually differs. Setting the same libraries again raises nothing.
            var sig = Signature;

            foreach (var library in m_libraries)
            {
                // The old libraries are unsubscribed before the clear, so they stop reporting and
                // have their Events flag turned off.
                UnsubscribeLibrary(library);
            }

            m_libraries.Clear();

            foreach (var library in libraries)
            {
                // A library repeated in the input is stored and subscribed only once.
                if (m_libraries.Add(library))
                {
                    SubscribeLibrary(library);
                }
            }

            if (Signature != sig)
            {
                // The Reset event carries the first library in hash-set order, or the default
                // value when the set is now empty.
                OnSetChanged(new EventArgs(EventArgs.Kinds.Reset, m_libraries.FirstOrDefault()));
            }
        }

        /// <summary>
        /// Finds the specified base uri.
        /// </summary>
        /// <param name="baseUri">The base uri.</param>
        /// <returns>The library if found; otherwise null.</returns>
        public virtual TLibrary Find(Uri baseUri)
        {
            // Returns the first match in hash-set order, or the default value when none matches.
            return m_libraries.FirstOrDefault(l => l.Base == baseUri);
        }

        #endregion

        #region Events

        /// <summary>
        /// Called when a library are added, removed or when the set has been reset..
        /// </summary>
        /// <param name="args">The <see cref="EventArgs" /> instance containing the event data.</param>
        protected abstract void OnSetChanged(EventArgs args);

        /// <summary>
        /// Called when a library has been added.
        /// </summary>
        /// <param name="library">The library.</param>
        protected virtual void OnLibraryAdded(TLibrary library)
        {
            // The library is wired up before listeners hear of it.
            SubscribeLibrary(library);
            OnSetChanged(new EventArgs(EventArgs.Kinds.Added, library));
        }

        /// <summary>
        /// Called when [library removed].
        /// </summary>
        /// <param name="library">The library.</param>
        protected virtual void OnLibraryRemoved(TLibrary library)
        {
            UnsubscribeLibrary(library);
            OnSetChanged(new EventArgs(EventArgs.Kinds.Removed, library));
        }

        /// <summary>
        /// Called when [library changed].
        /// </summary>
        /// <param name="library">The library.</param>
        protected virtual void OnLibraryChanged(TLibrary library)
        {
            OnSetChanged(new EventArgs(EventArgs.Kinds.Changed, library));
        }

        /// <summary>
        /// Subscribe to the <see cref="ILibrary.Changed" /> event of the specified library.
        /// </summary>
        /// <param name="library">The library.</param>
        protected void SubscribeLibrary(TLibrary library)
        {
            // The filter and Events flag are always pushed to the library. The Changed handler is
            // attached only while events are enabled.
            library.EventsFilter = EventsFilter;
            library.Events = m_events;
            if (m_events)
            {
                library.Changed += OnChanged;
            }
        }

        /// <summary>
        /// Unsubscribe from the <see cref="ILibrary.Changed" /> event of the specified library.
        /// </summary>
        /// <param name="library">The library.</param>
        protected void UnsubscribeLibrary(TLibrary library)
        {
            library.Changed -= OnChanged;

            // Every unsubscribe turns the library's events off. ResubscribeLibrary relies on
            // SubscribeLibrary to restore them.
            library.Events = false;
        }

        /// <summary>
        /// Resubscribe to the <see cref="ILibrary.Changed" /> event of the specified library.
        /// </summary>
        /// <param name="library">The library.</param>
        protected void ResubscribeLibrary(TLibrary library)
        {
            UnsubscribeLibrary(library);
            SubscribeLibrary(library);
        }

        #endregion

        #region Transformation

        /// <summary>
        /// Computes the signature of this <see cref="LibrarySet{TLibrary}" />.
        /// </summary>
        /// <returns>The signature of this <see cref="LibrarySet{TLibrary}" /></returns>
        public string Signature => this.Cast<ILibrary>().ComputeSignature();

        #endregion

        #region Enumerable

        void OnChanged(ILibrary library)
        {
            // Changes from libraries that are not TLibrary are ignored.
            if (library is TLibrary typed)
                OnLibraryChanged(typed);
        }

        /// <inheritdoc />
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        /// <inheritdoc />
        public IEnumerator<TLibrary> GetEnumerator() => m_libraries.GetEnumerator();

        #endregion

        #region Serializable

        /// <inheritdoc />
        public virtual void Read(IReader reader)
        {
            // The set is replaced only when an array is present; otherwise the existing set stays.
            // Libraries read here are not subscribed.
            using (var ar = reader.ToArray<TLibrary>())
            {
                if (ar.TryReadArray(out var data))
                {
                    m_libraries = new HashSet<TLibrary>(data);
                }
            }
        }

        /// <inheritdoc />
        public virtual void Write(IWriter writer)
        {
            // An empty set writes nothing. Read then finds no array and keeps its empty set, so
            // the round trip holds.
            if (m_libraries.Count == 0)
                return;

            using (var ar = writer.ToArray<TLibrary>())
            {
                ar.WriteArray(m_libraries);
            }
        }

        #endregion
    }
}
