/*
 * Builds a proxy over a site library that can expand, reduce and visit paths asynchronously. The
 * generic classes narrow the type parameters step by step. The four-parameter SiteProxyFastLibrary
 * does the work, and the shorter forms fix the shelf type to ILibraryShelf and then the path and
 * code types to ILibraryPath and ICode. The Any* family fixes the wrapped library type to the
 * IStorageSiteFastLibrary interface itself. Expand, Reduce and Visit keep no state of their own:
 * they hand their arguments to the wrapped library and return its task unchanged, and the rest of
 * the behaviour comes from SiteProxyLibrary.
 */
using System.Threading;
using System.Threading.Tasks;
using Rhino.Runtime.Code.Headers;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage {
	/// <summary>
	/// Provides a caching layer between a <see cref="SiteLibrary"/> and a <see cref="DiskLibrary"/>. Using a Site by itself has performance issues
	/// because all actions require hitting the internet, so this class can be used to only grab new values after
	/// the cache has expired
	/// </summary>
	public abstract class AnySiteProxyFastLibrary : AnySiteProxyFastLibrary<ILibraryPath, ICode> {
		[DataConstructor]
		protected AnySiteProxyFastLibrary()
		{}

		protected AnySiteProxyFastLibrary(IStorageSiteFastLibrary library):base(library)
		{}
	}
	
	public abstract class AnySiteProxyFastLibrary<TCode> : AnySiteProxyFastLibrary<ILibraryPath, TCode> where TCode : class, ICode {
		[DataConstructor]
		protected AnySiteProxyFastLibrary()
		{}

		protected AnySiteProxyFastLibrary(IStorageSiteFastLibrary library):base(library)
		{}
	}
	
	public abstract class AnySiteProxyFastLibrary<TPath, TCode> : AnySiteProxyFastLibrary<ILibraryShelf<TPath, TCode>, TPath, TCode> where TPath : class, ILibraryPath where TCode : class, ICode {
		[DataConstructor]
		protected AnySiteProxyFastLibrary()
		{}

		protected AnySiteProxyFastLibrary(IStorageSiteFastLibrary library):base(library)
		{}
	}

	/// <summary>
	/// Accepts any IStorageSiteFastLibrary, so callers need not name a concrete site class.
	/// </summary>
	public abstract class AnySiteProxyFastLibrary<TShelf, TPath, TCode> : SiteProxyFastLibrary<TShelf, TPath, TCode, IStorageSiteFastLibrary> where TShelf : ILibraryShelf<TPath, TCode> where TPath : class, ILibraryPath where TCode : class, ICode {
		[DataConstructor]
		protected AnySiteProxyFastLibrary()
		{}

		protected AnySiteProxyFastLibrary(IStorageSiteFastLibrary library):base(library)
		{}
	}
	
	/// <summary>
	/// Uses ILibraryPath and ICode, so callers choose only the wrapped library type.
	/// </summary>
	public abstract class SiteProxyFastLibrary<TSiteLibrary> : SiteProxyFastLibrary<ILibraryPath, ICode, TSiteLibrary> where TSiteLibrary : IStorageSiteFastLibrary {
		[DataConstructor]
		protected SiteProxyFastLibrary()
		{}

		protected SiteProxyFastLibrary(TSiteLibrary library):base(library)
		{}
	}
	
	public abstract class SiteProxyFastLibrary<TCode, TSiteLibrary> : SiteProxyFastLibrary<ILibraryPath, TCode, TSiteLibrary> where TCode : class, ICode where TSiteLibrary : IStorageSiteFastLibrary {
		[DataConstructor]
		protected SiteProxyFastLibrary()
		{}

		protected SiteProxyFastLibrary(TSiteLibrary library):base(library)
		{}
	}
	
	public abstract class SiteProxyFastLibrary<TPath, TCode, TSiteLibrary> : SiteProxyFastLibrary<ILibraryShelf<TPath, TCode>, TPath, TCode, TSiteLibrary> where TPath : class, ILibraryPath where TCode : class, ICode where TSiteLibrary : IStorageSiteFastLibrary {
		[DataConstructor]
		protected SiteProxyFastLibrary()
		{}

		protected SiteProxyFastLibrary(TSiteLibrary library):base(library)
		{}
	}

	public abstract class SiteProxyFastLibrary<TShelf, TPath, TCode, TSiteLibrary> : SiteProxyLibrary<TShelf, TPath, TCode, TSiteLibrary>, IStorageSiteFastLibrary where TShelf : ILibraryShelf<TPath, TCode> where TPath : class, ILibraryPath where TCode : class, ICode where TSiteLibrary : IStorageSiteFastLibrary {
		[DataConstructor]
		protected SiteProxyFastLibrary()
		{}

		protected SiteProxyFastLibrary(TSiteLibrary library):base(library)
		{}

		/// <summary>
		/// Returns the wrapped library's task without awaiting it. Completion, faults and
		/// cancellation all come from that task, and the token is passed through unchanged.
		/// </summary>
		public Task Expand(ILibraryPath path, CancellationToken token) {
			return m_library.Expand(path, token);
		}

		/// <summary>
		/// Same as the Expand overload above, except that the filter is also handed to the wrapped
		/// library.
		/// </summary>
		public Task Expand(ILibraryPath path, ILibraryFilter filter, CancellationToken token) {
			return m_library.Expand(path, filter, token);
		}

		/// <summary>
		/// Reduce takes no cancellation token, so once it is called it cannot be cancelled through
		/// this proxy.
		/// </summary>
		public Task Reduce(ILibraryPath path) {
			return m_library.Reduce(path);
		}

		/// <summary>
		/// The wrapped library drives the visitor, so this proxy never sees the individual visits.
		/// </summary>
		public Task Visit(ILibraryVisitor visitor, CancellationToken token) {
			return m_library.Visit(visitor, token);
		}
	}
}
