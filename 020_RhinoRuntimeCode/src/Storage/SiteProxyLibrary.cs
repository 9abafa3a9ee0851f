/*
 * Builds a proxy that presents a wrapped IStorageSiteLibrary as a library of its own. The
 * four-parameter SiteProxyLibrary forwards the hidden-entry flag and the hidden checks to the
 * wrapped library and relays its Changed event. The shorter generic forms only fix the shelf, path
 * and code types, and the Any* family fixes the wrapped type to the interface. Because the flag
 * lives in the wrapped library, setting it through the proxy changes it for every other user of
 * that library.
 */
using Rhino.Runtime.Code.Headers;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage {
	/// <summary>
	/// Provides a caching layer between a <see cref="SiteLibrary"/> and a <see cref="DiskLibrary"/>. Using a Site by itself has performance issues
	/// because all actions require hitting the internet, so this class can be used to only grab new values after
	/// the cache has expired
	/// </summary>
	public abstract class AnySiteProxyLibrary : AnySiteProxyLibrary<ILibraryPath, ICode> {
		[DataConstructor]
		protected AnySiteProxyLibrary()
		{}

		protected AnySiteProxyLibrary(IStorageSiteLibrary library):base(library)
		{}
	}
	
	public abstract class AnySiteProxyLibrary<TCode> : AnySiteProxyLibrary<ILibraryPath, TCode> where TCode : class, ICode {
		[DataConstructor]
		protected AnySiteProxyLibrary()
		{}

		protected AnySiteProxyLibrary(IStorageSiteLibrary library):base(library)
		{}
	}
	
	/// <summary>
	/// This form fixes the shelf to the concrete LibraryShelf type, whereas the three-parameter
	/// SiteProxyLibrary uses the ILibraryShelf interface.
	/// </summary>
	public abstract class AnySiteProxyLibrary<TPath, TCode> : AnySiteProxyLibrary<LibraryShelf<TPath, TCode>, TPath, TCode> where TPath : class, ILibraryPath where TCode : class, ICode {
		[DataConstructor]
		protected AnySiteProxyLibrary()
		{}

		protected AnySiteProxyLibrary(IStorageSiteLibrary library):base(library)
		{}
	}

	public abstract class AnySiteProxyLibrary<TShelf, TPath, TCode> : SiteProxyLibrary<TShelf, TPath, TCode, IStorageSiteLibrary> where TShelf : ILibraryShelf<TPath, TCode> where TPath : class, ILibraryPath where TCode : class, ICode {
		[DataConstructor]
		protected AnySiteProxyLibrary()
		{}

		protected AnySiteProxyLibrary(IStorageSiteLibrary library):base(library)
		{}
	}
	
	public abstract class SiteProxyLibrary<TSiteLibrary> : SiteProxyLibrary<ILibraryPath, ICode, TSiteLibrary> where TSiteLibrary : IStorageSiteLibrary {
		[DataConstructor]
		protected SiteProxyLibrary()
		{}

		protected SiteProxyLibrary(TSiteLibrary library):base(library)
		{}
	}
	
	public abstract class SiteProxyLibrary<TCode, TSiteLibrary> : SiteProxyLibrary<ILibraryPath, TCode, TSiteLibrary> where TCode : class, ICode where TSiteLibrary : IStorageSiteLibrary {
		[DataConstructor]
		protected SiteProxyLibrary()
		{}

		protected SiteProxyLibrary(TSiteLibrary library):base(library)
		{}
	}
	
	public abstract class SiteProxyLibrary<TPath, TCode, TSiteLibrary> : SiteProxyLibrary<ILibraryShelf<TPath, TCode>, TPath, TCode, TSiteLibrary> where TPath : class, ILibraryPath where TCode : class, ICode where TSiteLibrary : IStorageSiteLibrary {
		[DataConstructor]
		protected SiteProxyLibrary()
		{}

		protected SiteProxyLibrary(TSiteLibrary library):base(library)
		{}
	}

	public abstract class SiteProxyLibrary<TShelf, TPath, TCode, TSiteLibrary> : LibraryProxy<TShelf, TPath, TCode, TSiteLibrary>, IStorageSiteLibrary where TShelf : ILibraryShelf<TPath, TCode> where TPath : class, ILibraryPath where TCode : class, ICode where TSiteLibrary : IStorageSiteLibrary {
		/// <summary>
		/// There is no backing field: reads and writes go straight to the wrapped library.
		/// </summary>
		public bool EnumerateHidden {
			get => m_library.EnumerateHidden;
			set => m_library.EnumerateHidden = value;
		}

		[DataConstructor]
		protected SiteProxyLibrary()
		{}

		/// <summary>
		/// Subscribing here turns each Changed event of the wrapped library into OnLibraryChanged
		/// on this proxy. The data constructor does not subscribe, so a proxy built that way does
		/// not relay changes.
		/// </summary>
		protected SiteProxyLibrary(TSiteLibrary library):base(library) {
			m_library.Changed += l => OnLibraryChanged();
		}

		/// <summary>
		/// Mirrors SiteLibrary: a TPath goes to the typed overload, and anything else, including
		/// null, throws ArgumentTypeException.
		/// </summary>
		bool IStorageSiteLibrary.IsHidden(ILibraryPath path) {
			if(path is TPath typedPath)
				return IsHidden(typedPath);
			throw new ArgumentTypeException("path", typeof(TPath));
		}
		/// <summary>
		/// Virtual so that subclasses can hide more or fewer entries. By default, the answer comes
		/// from the library that GetLibrary returns.
		/// </summary>
		public virtual bool IsHidden(TPath path) {
			return GetLibrary().IsHidden(path);
		}

		bool IStorageSiteLibrary.IsHidden(ICode code) {
			if(code is TCode typedCode)
				return IsHidden(typedCode);
			throw new ArgumentTypeException("code", typeof(TCode));
		}
		/// <summary>
		/// Codes get the same default: the answer comes from the library that GetLibrary returns.
		/// </summary>
		public virtual bool IsHidden(TCode code) {
			return GetLibrary().IsHidden(code);
		}
	}
}
