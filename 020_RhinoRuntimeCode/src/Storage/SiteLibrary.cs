/*
 * Defines the abstract base classes for libraries that are read from a site URI. The
 * three-parameter SiteLibrary adds a language filter and a hidden-entry flag to Library, and it
 * returns only the codes whose language matches that filter. The two-parameter form fixes the
 * shelf type. The one-parameter form also fixes the path type and builds LibraryPath and
 * LibraryShelf instances. SiteLibraryMutable adds a read-only flag and the URI storage operations
 * that each concrete site library must implement.
 */
using System;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Collections.Generic;
using System.Security.Cryptography;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage {
	/// <summary>
	/// Provides an <see cref="IStorageSiteLibraryMutable"/> from accessing a site URI.
	/// </summary>
	/// <remarks>There is no inherent caching; each call to <see cref="Load(Uri)"/> will hit the internet, therefore
	/// it is highly recommended to use a class extending <see cref="SiteProxyLibraryMutable{TSiteLibrary}"/> if you wish to load the same
	/// sites frequently to either (1) use a cached version on disk, or (2) force an entire crawl on construction
	/// </remarks>
	public abstract class SiteLibraryMutable<TShelf, TPath, TCode> : SiteLibrary<TShelf, TPath, TCode>, IStorageSiteLibraryMutable<TShelf, TPath, TCode> where TShelf : ILibraryShelf<TPath, TCode> where TPath : class, ILibraryPath where TCode : Template {
		/// <summary>
		/// Starts false, so a library stays writable until a subclass sets IsReadOnly.
		/// </summary>
		protected bool m_readOnly;

		public bool IsReadOnly {
			get => m_readOnly;
			// Only subclasses can set this. OnReadOnlyChanged fires only when the value actually
			// changes, so setting true twice in a row notifies once.
			protected set {
				if (m_readOnly != value) {
					m_readOnly = value;
					OnReadOnlyChanged();
				}
			}
		}

		[DataConstructor]
		protected SiteLibraryMutable()
		{}

		protected SiteLibraryMutable(Uri baseUri):base(baseUri)
		{}

		protected SiteLibraryMutable(Uri baseUri, LanguageSpec querySpec):base(baseUri, querySpec)
		{}

		protected SiteLibraryMutable(Uri baseUri, LanguageSpec querySpec, TCode code):base(baseUri, querySpec, code)
		{}

		protected SiteLibraryMutable(Uri baseUri, LanguageSpec querySpec, IEnumerable<TCode> collection) : base(baseUri, querySpec, collection)
		{}

		/// <summary>
		/// Each concrete site library implements these URI-keyed operations. The Try variants
		/// report success through their bool result.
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

		protected virtual void OnReadOnlyChanged() {}
	}

	public abstract class SiteLibrary<TCode> : SiteLibrary<ILibraryPath, TCode>, IStorageSiteLibrary<TCode> where TCode : Template {
		[DataConstructor]
		protected SiteLibrary()
		{}

		protected SiteLibrary(Uri baseUri):base(baseUri)
		{}

		protected SiteLibrary(Uri baseUri, LanguageSpec querySpec):base(baseUri, querySpec)
		{}

		protected SiteLibrary(Uri baseUri, LanguageSpec querySpec, TCode code):base(baseUri, querySpec, code)
		{}

		protected SiteLibrary(Uri baseUri, LanguageSpec querySpec, IEnumerable<TCode> codes) : base(baseUri, querySpec, codes)
		{}

		/// <summary>
		/// In this form, paths are plain LibraryPath objects built from the URI.
		/// </summary>
		protected override ILibraryPath CreatePath(Uri uri) {
			return new LibraryPath(uri);
		}

		/// <summary>
		/// Shelves are built as LibraryShelf&lt;TCode&gt; from the parent path, child paths and
		/// codes that are passed in.
		/// </summary>
		protected override ILibraryShelf<ILibraryPath, TCode> CreateShelf(ILibraryPath path, IEnumerable<ILibraryPath> paths, IEnumerable<TCode> codes) {
			return new LibraryShelf<TCode>(path, paths, codes);
		}
	}

	public abstract class SiteLibrary<TPath, TCode> : SiteLibrary<ILibraryShelf<TPath, TCode>, TPath, TCode>, IStorageSiteLibrary<TPath, TCode> where TPath : class, ILibraryPath where TCode : Template {
		[DataConstructor]
		protected SiteLibrary()
		{}

		protected SiteLibrary(Uri baseUri):base(baseUri)
		{}

		protected SiteLibrary(Uri baseUri, LanguageSpec querySpec):base(baseUri, querySpec)
		{}

		protected SiteLibrary(Uri baseUri, LanguageSpec querySpec, TCode code):base(baseUri, querySpec, code)
		{}

		protected SiteLibrary(Uri baseUri, LanguageSpec querySpec, IEnumerable<TCode> codes) : base(baseUri, querySpec, codes)
		{}
	}

	public abstract class SiteLibrary<TShelf, TPath, TCode> : Library<TShelf, TPath, TCode>, IStorageSiteLibrary<TShelf, TPath, TCode> where TShelf : ILibraryShelf<TPath, TCode> where TPath : class, ILibraryPath where TCode : Template {
		/// <summary>
		/// This holds only the flag. Which entries count as hidden is decided by the abstract
		/// IsHidden overloads.
		/// </summary>
		protected bool m_enumerateHidden;

		public bool EnumerateHidden {
			get => m_enumerateHidden;
			// On a real change, the subclass hook runs first and OnLibraryChanged runs second, so
			// listeners hear of the library change after the subclass has reacted to the new
			// value.
			set {
				if (m_enumerateHidden != value) {
					m_enumerateHidden = value;
					OnEnumerateHiddenChanged();
					OnLibraryChanged();
				}
			}
		}
		
		/// <summary>
		/// SafeGetCodes applies this language filter. LanguageSpec.Any is the default for both the
		/// data constructor (through this initializer) and the URI-only constructor (through
		/// chaining).
		/// </summary>
		protected LanguageSpec m_spec = LanguageSpec.Any;

		[DataConstructor]
		protected SiteLibrary()
		{}

		protected SiteLibrary(Uri baseUri):this(baseUri, LanguageSpec.Any)
		{}

		protected SiteLibrary(Uri baseUri, LanguageSpec querySpec):base(baseUri)
		{
			this.m_spec = querySpec;
		}

		/// <summary>
		/// A single code is wrapped in a one-element array, so the base receives the same
		/// collection shape as it does from the multi-code constructor.
		/// </summary>
		protected SiteLibrary(Uri baseUri, LanguageSpec querySpec, TCode code):base(baseUri, new TCode[] { code })
		{
			m_spec = querySpec;
		}

		protected SiteLibrary(Uri baseUri, LanguageSpec querySpec, IEnumerable<TCode> codes) : base(baseUri, codes)
		{
			m_spec = querySpec;
		}

		/// <summary>
		/// Untyped interface entry point. A TPath is forwarded to the typed overload. Any other
		/// type, including null because the pattern test fails on null, throws
		/// ArgumentTypeException.
		/// </summary>
		bool IStorageSiteLibrary.IsHidden(ILibraryPath path) {
			if(path is TPath typedPath)
				return IsHidden(typedPath);
			throw new ArgumentTypeException("path", typeof(TPath));
		}
		public abstract bool IsHidden(TPath path);

		/// <summary>
		/// The same check applies to codes: only a TCode reaches the typed overload, and anything
		/// else throws.
		/// </summary>
		bool IStorageSiteLibrary.IsHidden(ICode code) {
			if(code is TCode typedCode)
				return IsHidden(typedCode);
			throw new ArgumentTypeException("code", typeof(TCode));
		}
		public abstract bool IsHidden(TCode code);

		protected virtual void OnEnumerateHiddenChanged() {}

		/// <summary>
		/// Where is lazy, so m_spec is read when the result is enumerated, not when this method is
		/// called. A code is kept only when m_spec.Matches accepts its LanguageSpec.
		/// </summary>
		protected override IEnumerable<TCode> SafeGetCodes() {
			return m_codes.Where(c => m_spec.Matches(c.LanguageSpec));
		}
	}
}
