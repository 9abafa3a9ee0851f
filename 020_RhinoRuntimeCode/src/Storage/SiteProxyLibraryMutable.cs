/*
 * Builds a proxy that passes every storage operation of an IStorageSiteLibraryMutable straight
 * through to the wrapped library. The shorter generic classes only fix the shelf, path, code and
 * wrapped-library types before reaching the four-parameter SiteProxyLibraryMutable. That class
 * extends SiteProxyLibrary, so it also forwards the hidden-entry flag and relays change events.
 * Read-only state is read from the wrapped library on each access, so every relayed change
 * notification is also reported to subclasses as a possible read-only change.
 */
using System;
using System.IO;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage {
	/// <summary>
	/// Provides a proxy over a <see cref="IStorageSiteLibraryMutable"/> that forwards all storage operations to it
	/// </summary>
	public abstract class AnySiteProxyLibraryMutable : AnySiteProxyLibraryMutable<ILibraryPath, ICode> {
		[DataConstructor]
		protected AnySiteProxyLibraryMutable()
		{}

		protected AnySiteProxyLibraryMutable(IStorageSiteLibraryMutable library):base(library)
		{}
	}

	public abstract class AnySiteProxyLibraryMutable<TCode> : AnySiteProxyLibraryMutable<ILibraryPath, TCode> where TCode : class, ICode {
		[DataConstructor]
		protected AnySiteProxyLibraryMutable()
		{}

		protected AnySiteProxyLibraryMutable(IStorageSiteLibraryMutable library):base(library)
		{}
	}

	public abstract class AnySiteProxyLibraryMutable<TPath, TCode> : AnySiteProxyLibraryMutable<ILibraryShelf<TPath, TCode>, TPath, TCode> where TPath : class, ILibraryPath where TCode : class, ICode {
		[DataConstructor]
		protected AnySiteProxyLibraryMutable()
		{}

		protected AnySiteProxyLibraryMutable(IStorageSiteLibraryMutable library):base(library)
		{}
	}

	/// <summary>
	/// Accepts any IStorageSiteLibraryMutable instead of a specific site class.
	/// </summary>
	public abstract class AnySiteProxyLibraryMutable<TShelf, TPath, TCode> : SiteProxyLibraryMutable<TShelf, TPath, TCode, IStorageSiteLibraryMutable> where TShelf : ILibraryShelf<TPath, TCode> where TPath : class, ILibraryPath where TCode : class, ICode {
		[DataConstructor]
		protected AnySiteProxyLibraryMutable()
		{}

		protected AnySiteProxyLibraryMutable(IStorageSiteLibraryMutable library):base(library)
		{}
	}

	public abstract class SiteProxyLibraryMutable<TSiteLibrary> : SiteProxyLibraryMutable<ILibraryPath, ICode, TSiteLibrary> where TSiteLibrary : IStorageSiteLibraryMutable {
		[DataConstructor]
		protected SiteProxyLibraryMutable()
		{}

		protected SiteProxyLibraryMutable(TSiteLibrary library):base(library)
		{}
	}

	public abstract class SiteProxyLibraryMutable<TCode, TSiteLibrary> : SiteProxyLibraryMutable<ILibraryPath, TCode, TSiteLibrary> where TCode : class, ICode where TSiteLibrary : IStorageSiteLibraryMutable {
		[DataConstructor]
		protected SiteProxyLibraryMutable()
		{}

		protected SiteProxyLibraryMutable(TSiteLibrary library):base(library)
		{}
	}

	public abstract class SiteProxyLibraryMutable<TPath, TCode, TSiteLibrary> : SiteProxyLibraryMutable<ILibraryShelf<TPath, TCode>, TPath, TCode, TSiteLibrary> where TPath : class, ILibraryPath where TCode : class, ICode where TSiteLibrary : IStorageSiteLibraryMutable {
		[DataConstructor]
		protected SiteProxyLibraryMutable()
		{}

		protected SiteProxyLibraryMutable(TSiteLibrary library):base(library)
		{}
	}

	public abstract class SiteProxyLibraryMutable<TShelf, TPath, TCode, TSiteLibrary> : SiteProxyLibrary<TShelf, TPath, TCode, TSiteLibrary>, IStorageSiteLibraryMutable where TShelf : ILibraryShelf<TPath, TCode> where TPath : class, ILibraryPath where TCode : class, ICode where TSiteLibrary : IStorageSiteLibraryMutable {
		/// <summary>
		/// With no wrapped library, for example after the data constructor and before one is
		/// assigned, the proxy reports itself read-only instead of failing.
		/// </summary>
		public bool IsReadOnly => m_library?.IsReadOnly ?? true;

		[DataConstructor]
		protected SiteProxyLibraryMutable()
		{}

		protected SiteProxyLibraryMutable(TSiteLibrary library) : base(library)
		{}

		/// <summary>
		/// Each storage call hands its URI arguments to the wrapped library and returns that
		/// library's result unchanged.
		/// </summary>
		public FileAttributes GetAttributes(Uri uri) {
			return m_library.GetAttributes(uri);
		}

		public bool Exists(Uri uri) {
			return m_library.Exists(uri);
		}

		public IStorage Load(Uri uri) {
			return m_library.Load(uri);
		}

		public bool Make(Uri uri) {
			return m_library.Make(uri);
		}

		public bool Move(Uri fromUri, Uri toUri) {
			return m_library.Move(fromUri, toUri);
		}

		public bool Remove(Uri uri) {
			return m_library.Remove(uri);
		}

		/// <summary>
		/// The out value is whatever the wrapped library sets.
		/// </summary>
		public bool TryLoad(Uri uri, out IStorage storage) {
			return m_library.TryLoad(uri, out storage);
		}

		public bool TryMake(Uri uri) {
			return m_library.TryMake(uri);
		}

		public bool TryMove(Uri fromUri, Uri toUri) {
			return m_library.TryMove(fromUri, toUri);
		}

		public bool TryRemove(Uri uri) {
			return m_library.TryRemove(uri);
		}

		/// <summary>
		/// This runs for each relayed Changed event, because SiteProxyLibrary's handler calls
		/// OnLibraryChanged. After the base work, it calls OnReadOnlyChanged without comparing old
		/// and new values, so the hook runs even when IsReadOnly did not change.
		/// </summary>
		protected override void OnLibraryChanged() {
			base.OnLibraryChanged();
			OnReadOnlyChanged();
		}

		/// <summary>
		/// Subclass hook that runs after every library change, not only when IsReadOnly differs.
		/// </summary>
		protected virtual void OnReadOnlyChanged() {}
	}
}
