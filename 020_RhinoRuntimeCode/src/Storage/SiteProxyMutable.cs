/*
 * Builds mutable proxies over an IStorageSiteFastLibrary. The four-parameter
 * SiteProxyFastLibraryMutable inherits from SiteProxyFastLibrary the forwarding of Expand, Reduce,
 * Visit and the hidden-entry flag, along with change relaying. Unlike SiteProxyLibraryMutable, it
 * keeps its own read-only flag and leaves every storage operation abstract, so a subclass decides
 * how URIs are loaded, made, moved and removed. The shorter generic classes, and the Any* family
 * that fixes the wrapped type to IStorageSiteFastLibrary, only narrow type parameters and pass the
 * library to the base constructor.
 */
using System;
using System.IO;
using Rhino.Runtime.Code.Headers;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage {
	/// <summary>
	/// Provides a caching layer between a <see cref="SiteLibraryMutable"/> and a <see cref="DiskLibraryMutable"/>. Using a Site by itself has performance issues
	/// because all actions require hitting the internet, so this class can be used to only grab new values after
	/// the cache has expired
	/// </summary>
	public abstract class AnySiteProxyFastLibraryMutable : AnySiteProxyFastLibraryMutable<ILibraryPath, ICode> {
		[DataConstructor]
		protected AnySiteProxyFastLibraryMutable()
		{}

		protected AnySiteProxyFastLibraryMutable(IStorageSiteFastLibrary library):base(library)
		{}
	}
	
	public abstract class AnySiteProxyFastLibraryMutable<TCode> : AnySiteProxyFastLibraryMutable<ILibraryPath, TCode> where TCode : class, ICode {
		[DataConstructor]
		protected AnySiteProxyFastLibraryMutable()
		{}

		protected AnySiteProxyFastLibraryMutable(IStorageSiteFastLibrary library):base(library)
		{}
	}
	
	public abstract class AnySiteProxyFastLibraryMutable<TPath, TCode> : AnySiteProxyFastLibraryMutable<ILibraryShelf<TPath, TCode>, TPath, TCode> where TPath : class, ILibraryPath where TCode : class, ICode {
		[DataConstructor]
		protected AnySiteProxyFastLibraryMutable()
		{}

		protected AnySiteProxyFastLibraryMutable(IStorageSiteFastLibrary library):base(library)
		{}
	}

	/// <summary>
	/// Accepts any IStorageSiteFastLibrary as the wrapped library.
	/// </summary>
	public abstract class AnySiteProxyFastLibraryMutable<TShelf, TPath, TCode> : SiteProxyFastLibraryMutable<TShelf, TPath, TCode, IStorageSiteFastLibrary> where TShelf : ILibraryShelf<TPath, TCode> where TPath : class, ILibraryPath where TCode : class, ICode {
		[DataConstructor]
		protected AnySiteProxyFastLibraryMutable()
		{}

		protected AnySiteProxyFastLibraryMutable(IStorageSiteFastLibrary library):base(library)
		{}
	}
	
	public abstract class SiteProxyFastLibraryMutable<TSiteLibrary> : SiteProxyFastLibraryMutable<ILibraryPath, ICode, TSiteLibrary> where TSiteLibrary : IStorageSiteFastLibrary {
		[DataConstructor]
		protected SiteProxyFastLibraryMutable()
		{}

		protected SiteProxyFastLibraryMutable(TSiteLibrary library):base(library)
		{}
	}
	
	public abstract class SiteProxyFastLibraryMutable<TCode, TSiteLibrary> : SiteProxyFastLibraryMutable<ILibraryPath, TCode, TSiteLibrary> where TCode : class, ICode where TSiteLibrary : IStorageSiteFastLibrary {
		[DataConstructor]
		protected SiteProxyFastLibraryMutable()
		{}

		protected SiteProxyFastLibraryMutable(TSiteLibrary library):base(library)
		{}
	}
	
	public abstract class SiteProxyFastLibraryMutable<TPath, TCode, TSiteLibrary> : SiteProxyFastLibraryMutable<ILibraryShelf<TPath, TCode>, TPath, TCode, TSiteLibrary> where TPath : class, ILibraryPath where TCode : class, ICode where TSiteLibrary : IStorageSiteFastLibrary {
		[DataConstructor]
		protected SiteProxyFastLibraryMutable()
		{}

		protected SiteProxyFastLibraryMutable(TSiteLibrary library):base(library)
		{}
	}

	public abstract class SiteProxyFastLibraryMutable<TShelf, TPath, TCode, TSiteLibrary> : SiteProxyFastLibrary<TShelf, TPath, TCode, TSiteLibrary>, IStorageSiteFastLibraryMutable where TShelf : ILibraryShelf<TPath, TCode> where TPath : class, ILibraryPath where TCode : class, ICode where TSiteLibrary : IStorageSiteFastLibrary {
		/// <summary>
		/// This flag is held locally rather than read from the wrapped library. It starts false, so
		/// the proxy stays writable until a subclass sets IsReadOnly.
		/// </summary>
		protected bool m_readOnly;

		public bool IsReadOnly {
			get => m_readOnly;
			// Only subclasses can change the state, and OnReadOnlyChanged runs only when the value
			// actually flips.
			protected set {
				if (m_readOnly != value) {
					m_readOnly = value;
					OnReadOnlyChanged();
				}
			}
		}

		[DataConstructor]
		protected SiteProxyFastLibraryMutable()
		{}

		protected SiteProxyFastLibraryMutable(TSiteLibrary library) : base(library)
		{}

		/// <summary>
		/// Nothing is forwarded by default: every subclass must implement these URI operations. The
		/// Try variants report success through their bool result.
		/// </summary>
		public abstract FileAttributes GetAttributes(Uri uri);
		public abstract bool Exists(Uri uri);
		public abstract IStorage Load(Uri uri);
		public abstract bool Make(Uri uri);
		public abstract bool Move(Uri fromUri, Uri toUri);
		public abstract bool Remove(Uri uri);
		public abstract bool TryLoad(Uri uri, out IStorage storage);
		public abstract bool TryMake(Uri uri);
		public abstract bool TryMove(Uri fromUri, Uri toUri);
		public abstract bool TryRemove(Uri uri);

		/// <summary>
		/// Within this class, the hook is called only from the IsReadOnly setter, after the new
		/// value has been stored.
		/// </summary>
		protected virtual void OnReadOnlyChanged() {}
	}
}
