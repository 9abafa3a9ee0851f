using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code;

/// <summary>
/// Represents an abstract base class for managing a collection of code elements.
/// </summary>
/// <typeparam name="TShelf">The type of library shelf.</typeparam>
/// <typeparam name="TPath">The type of library path.</typeparam>
/// <typeparam name="TCode">The type of code.</typeparam>
public abstract class Library<TShelf, TPath, TCode> : ILibrary, ILibrary<TShelf, TPath, TCode>, Serialization.ISerializable, IEquatable<ILibrary>
  where TShelf : ILibraryShelf<TPath, TCode>
  where TPath : class, ILibraryPath
  where TCode : class, ICode
{
  /// <summary>
  /// Invoked when a new library path instance is required.
  /// </summary>
  /// <param name="uri">The uri to create the path from.</param>
  /// <returns></returns>
  protected abstract TPath CreatePath(Uri uri);

  /// <summary>
  /// Invoked when a new library shelf instance is required.
  /// </summary>
  /// <param name="path">The shelf path.</param>
  /// <param name="paths">The collection of child paths.</param>
  /// <param name="codes">The collection of codes.</param>
  /// <returns></returns>
  protected abstract TShelf CreateShelf(TPath path, IEnumerable<TPath> paths, IEnumerable<TCode> codes);

  /// <summary>
  /// A basic signature computed from the library's base Uri and the signatures of its codes.
  /// </summary>
  /// <param name="library">The library to compute the signature for.</param>
  /// <returns></returns>
  public static string ComputeSignature(Library<TShelf, TPath, TCode> library)
  {
    // Signature input is the base uri text followed by each code signature in list order, so
    // reordering the codes changes the signature even when the set is the same.
    var buffer = new System.Text.StringBuilder();
    buffer.Append(library.Base.ToString());
    foreach (var code in library.GetCodes())
    {
      buffer.Append(code.Signature);
    }
    // The concatenated text is hashed by the storage helper so the result stays a fixed format
    // regardless of how many codes are appended.
    return Storage.StorageCharData.ComputeSignature(buffer.ToString());
  }

  /// <summary>
  /// A read/write protection object for this library.
  /// </summary>
  protected readonly System.Threading.ReaderWriterLockSlim m_lock = new(System.Threading.LockRecursionPolicy.SupportsRecursion);

  /// <summary>
  /// The library's root Uri instance.
  /// </summary>
  protected readonly Uri m_rootUri = Storage.StorageExtensions.EmptyUri;

  /// <summary>
  /// A lazy instance of the library's root path.
  /// </summary>
  private TPath? _rootPath;

  /// <summary>
  /// The base location of this library.
  /// Codes with absolute Uri's that are contained in the library base are 'inside' the library.
  /// </summary>
  private Uri _base = RhinoCode.Base;

  /// <summary>
  /// Gets a lazy loaded instance of the RootPath.
  /// </summary>
  protected TPath m_rootPath
  {
    get
    {
      // Created on first use so the abstract CreatePath is not called during base construction,
      // before a derived class has initialized its own state.
      _rootPath ??= CreatePath(m_rootUri);
      return _rootPath;
    }
  }

  /// <summary>
  /// The collection of codes in this library.
  /// </summary>
  protected List<TCode> m_codes = [];

  /// <summary>
  /// Initializes a new empty library instance.
  /// </summary>
  [Serialization.DataConstructor]
  protected Library() { }

  /// <summary>
  /// Initializes a new base library instance.
  /// </summary>
  protected Library(Uri? baseUri) : this()
  {
    Base = baseUri;
  }

  /// <summary>
  /// Initializes a new library instance with the specified codes.
  /// </summary>
  protected Library(Uri? baseUri, IEnumerable<TCode> collection) : this(baseUri)
  {
    // The incoming collection is copied, so later changes to the caller's sequence do not reach
    // the library.
    m_codes = [.. collection];
  }

  /// <summary>
  /// Gets the library's base Uri.
  /// </summary>
  public Uri Base
  {
    get => _base;
    // A null base falls back to the host base, so Base is never null; other values are normalized
    // to collection form so IsBaseOf treats them as a folder.
    protected set => _base = value is null ? RhinoCode.Base : value.ToCollectionUri();
  }

  #region Queries

  /// <summary>
  /// Returns all paths (i.e. directories) hosting codes in this library.
  /// </summary>
  /// <returns>A collection of path objects.</returns>
  IEnumerable<ILibraryPath> ILibrary.GetPaths() => GetPaths();

  /// <summary>
  /// Returns all paths (i.e. directories) hosting codes in this library.
  /// </summary>
  /// <returns>A collection of path objects.</returns>
  public virtual IEnumerable<TPath> GetPaths()
  {
    try
    {
      // Every query takes the write lock, not a read lock, so all access is serialized; the
      // recursive lock policy lets nested calls such as FindCode inside LockAndRemove enter again.
      m_lock.EnterWriteLock();
      // Materialized while the lock is held, because the lazy query reads m_codes and would
      // otherwise run after the lock is released.
      return SafeGetPaths().ToArray();
    }
    finally
    {
      // Checked before exit because EnterWriteLock may throw before the lock is held, and exiting
      // an unheld lock would throw from the finally block.
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
  }

  /// <summary>
  /// Get the first-level, non-recursive, non-filtered subpaths of the specified path.
  /// </summary>
  /// <param name="path">The host path.</param>
  /// <returns>A collection of child paths.</returns>
  IEnumerable<ILibraryPath> ILibrary.GetPaths(ILibraryPath path)
  {
    // A foreign path implementation is matched against this library's own paths by equality; a
    // path that is not found throws instead of returning empty.
    if (TryFindPath(path, out var tpath))
      return GetPaths(tpath);
    throw new LibraryPathMissingException(path);
  }

  /// <summary>
  /// Get the first-level, non-recursive, non-filtered subpaths of the specified path.
  /// </summary>
  /// <param name="path">The host path.</param>
  /// <returns>A collection of child paths.</returns>
  public virtual IEnumerable<TPath> GetPaths(TPath path)
  {
    try
    {
      m_lock.EnterWriteLock();
      return SafeGetPaths(path).ToArray();
    }
    finally
    {
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
  }

  /// <summary>
  /// Return all the codes in this library.
  /// </summary>
  /// <returns>A collection of code objects.</returns>
  /// <see cref="SafeGetCodes"/>
  IEnumerable<ICode> ILibrary.GetCodes() => GetCodes();

  /// <summary>
  /// Return all the codes in this library.
  /// </summary>
  /// <returns>A collection of code objects.</returns>
  /// <see cref="SafeGetCodes"/>
  IEnumerable<TCode> ILibrary<TCode>.GetCodes() => GetCodes();

  /// <summary>
  /// Return all the codes in this library.
  /// </summary>
  /// <returns>A collection of code objects.</returns>
  /// <see cref="SafeGetCodes"/>
  public virtual IEnumerable<TCode> GetCodes()
  {
    try
    {
      m_lock.EnterWriteLock();
      return SafeGetCodes().ToArray();
    }
    finally
    {
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
  }

  /// <summary>
  /// Return all codes related in the specified host path.
  /// </summary>
  /// <param name="path">The host path to obtain codes from.</param>
  /// <returns>A collection of code objects.</returns>
  IEnumerable<ICode> ILibrary.GetCodes(ILibraryPath path)
  {
    if (TryFindPath(path, out var tpath))
      return GetCodes(tpath);
    throw new LibraryPathMissingException(path);
  }

  /// <summary>
  /// Return all codes related in the specified host path.
  /// </summary>
  /// <param name="path">The host path to obtain codes from.</param>
  /// <returns>A collection of code objects.</returns>
  IEnumerable<TCode> ILibrary<TCode>.GetCodes(ILibraryPath path)
  {
    if (TryFindPath(path, out var tpath))
      return GetCodes(tpath);
    throw new LibraryPathMissingException(path);
  }

  /// <summary>
  /// Return all codes related in the specified host path.
  /// </summary>
  /// <remarks>
  /// NOTE: Only the most immediate path's codes are returned, not any of its subpaths.
  /// </remarks>
  /// <param name="path">The host path to obtain codes from.</param>
  /// <returns>A collection of code objects.</returns>
  public virtual IEnumerable<TCode> GetCodes(TPath path)
  {
    // Only this overload rejects null; the other query overloads would fail later with a null
    // reference.
    if (path is null)
      throw new ArgumentNullException(nameof(path));

    try
    {
      m_lock.EnterWriteLock();
      return SafeGetCodes(path).ToArray();
    }
    finally
    {
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
  }

  #endregion Queries

  #region Properties

  /// <summary>
  /// Gets number of codes in this library instances.
  /// </summary>
  public int Count => m_codes.Count;

  #endregion Properties

  #region LibraryShelf

  /// <summary>
  /// Traverse the library from the root path.
  /// </summary>
  /// <returns></returns>
  ILibraryShelf ILibrary.Traverse() => Traverse()!;

  /// <summary>
  /// Traverse the library from the root path.
  /// </summary>
  /// <returns></returns>
  ILibraryShelf<ILibraryPath, TCode> ILibrary<TCode>.Traverse() => Traverse()!;

  /// <summary>
  /// Traverse the library from the root path.
  /// </summary>
  /// <returns></returns>
  ILibraryShelf<TPath, TCode> ILibrary<TPath, TCode>.Traverse() => Traverse()!;

  /// <summary>
  /// Traverse the library from the root path.
  /// </summary>
  /// <returns></returns>
  public virtual TShelf Traverse()
  {
    try
    {
      m_lock.EnterWriteLock();
      // Both sequences are materialized inside the lock so the shelf receives stable arrays.
      var paths = SafeTraversePaths(m_rootPath).ToArray();
      var codes = SafeTraverseCodes(m_rootPath).ToArray();
      return CreateShelf(m_rootPath, paths, codes);
    }
    finally
    {
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
  }

  /// <summary>
  /// Traverse the library from a specified path.
  /// </summary>
  /// <param name="path">A valid path to traverse from.</param>
  /// <returns></returns>
  ILibraryShelf ILibrary.Traverse(ILibraryPath path) => TraverseGeneric(path)!;

  /// <summary>
  /// Traverse the library from a specified path.
  /// </summary>
  /// <param name="path">A valid path to traverse from.</param>
  /// <returns></returns>
  ILibraryShelf<ILibraryPath, TCode> ILibrary<TCode>.Traverse(ILibraryPath path) => TraverseGeneric(path)!;

  /// <summary>
  /// Traverse the library from a specified path.
  /// </summary>
  /// <param name="path">A valid path to traverse from.</param>
  /// <returns></returns>
  ILibraryShelf<TPath, TCode> ILibrary<TPath, TCode>.Traverse(ILibraryPath path) => TraverseGeneric(path)!;

  /// <summary>
  /// Traverse the library from a specified path.
  /// </summary>
  /// <param name="path">A valid path to traverse from.</param>
  /// <returns></returns>
  TShelf ILibrary<TShelf, TPath, TCode>.Traverse(ILibraryPath path) => TraverseGeneric(path);

  /// <summary>
  /// Traverse the library from a specified path.
  /// </summary>
  /// <param name="path">A valid path to traverse from.</param>
  /// <returns></returns>
  public virtual TShelf Traverse(TPath path)
  {
    // The root path goes through the root overload so both entry points build the root shelf the
    // same way.
    if (path.Uri.Equals(m_rootUri))
      return Traverse();

    try
    {
      m_lock.EnterWriteLock();
      // These sequences are lazy and are passed unmaterialized, so they read m_codes again,
      // possibly outside the lock, whenever the shelf enumerates them.
      var paths = SafeTraversePaths(path);
      var codes = SafeTraverseCodes(path);
      return CreateShelf(path, paths, codes);
    }
    finally
    {
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
  }

  /// <summary>
  /// Traverse the library, and return a shelf containing the codes matched by the filter.
  /// </summary>
  /// <param name="filter">Code filter.</param>
  /// <returns></returns>
  ILibraryShelf ILibrary.Traverse(ILibraryFilter filter) => Traverse(filter)!;

  /// <summary>
  /// Traverse the library, and return a shelf containing the codes matched by the filter.
  /// </summary>
  /// <param name="filter">Code filter.</param>
  /// <returns></returns>
  ILibraryShelf<ILibraryPath, TCode> ILibrary<TCode>.Traverse(ILibraryFilter filter) => Traverse(filter)!;

  /// <summary>
  /// Traverse the library, and return a shelf containing the codes matched by the filter.
  /// </summary>
  /// <param name="filter">Code filter.</param>
  /// <returns></returns>
  ILibraryShelf<TPath, TCode> ILibrary<TPath, TCode>.Traverse(ILibraryFilter filter) => Traverse(filter)!;

  /// <summary>
  /// Traverse the library, and return a shelf containing the codes matched by the filter.
  /// </summary>
  /// <param name="filter">Code filter.</param>
  /// <returns></returns>
  public virtual TShelf Traverse(ILibraryFilter filter)
  {
    try
    {
      m_lock.EnterWriteLock();
      // A path survives the filter if it matches, or if one of its direct child paths or codes
      // matches, so folders that lead to hits stay visible.
      var paths = SafeTraversePaths(m_rootPath).Where(p => PathPasses(p, filter)).ToArray();
      var codes = SafeTraverseCodes(m_rootPath).Where(filter.Matches).ToArray();
      return CreateShelf(m_rootPath, paths, codes);
    }
    finally
    {
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
  }

  /// <summary>
  /// Traverse the shelf in the specified path filtered by the specified code filter..
  /// </summary>
  /// <param name="path">The library path to traverse.</param>
  /// <param name="filter">The code filter.</param>
  /// <returns></returns>
  ILibraryShelf ILibrary.Traverse(ILibraryPath path, ILibraryFilter filter) => TraverseGeneric(path, filter)!;

  /// <summary>
  /// Traverse the shelf in the specified path filtered by the specified code filter..
  /// </summary>
  /// <param name="path">The library path to traverse.</param>
  /// <param name="filter">The code filter.</param>
  /// <returns></returns>
  ILibraryShelf<ILibraryPath, TCode> ILibrary<TCode>.Traverse(ILibraryPath path, ILibraryFilter filter) => TraverseGeneric(path, filter)!;

  /// <summary>
  /// Traverse the shelf in the specified path filtered by the specified code filter..
  /// </summary>
  /// <param name="path">The library path to traverse.</param>
  /// <param name="filter">The code filter.</param>
  /// <returns></returns>
  ILibraryShelf<TPath, TCode> ILibrary<TPath, TCode>.Traverse(ILibraryPath path, ILibraryFilter filter) => TraverseGeneric(path, filter)!;

  /// <summary>
  /// Traverse the shelf in the specified path filtered by the specified code filter..
  /// </summary>
  /// <param name="path">The library path to traverse.</param>
  /// <param name="filter">The code filter.</param>
  /// <returns></returns>
  TShelf ILibrary<TShelf, TPath, TCode>.Traverse(ILibraryPath path, ILibraryFilter filter) => TraverseGeneric(path, filter);

  /// <summary>
  /// Traverse the shelf in the specified path filtered by the specified code filter..
  /// </summary>
  /// <param name="path">The library path to traverse.</param>
  /// <param name="filter">The code filter.</param>
  /// <returns></returns>
  public virtual TShelf Traverse(TPath path, ILibraryFilter filter)
  {
    if (path.Uri.Equals(m_rootUri))
      return Traverse(filter);

    try
    {
      m_lock.EnterWriteLock();
      // Still lazy; the filter runs when the shelf enumerates, not under this lock.
      var paths = SafeTraversePaths(path).Where(p => PathPasses(p, filter));
      var codes = SafeTraverseCodes(path).Where(filter.Matches);
      return CreateShelf(path, paths, codes);
    }
    finally
    {
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
  }

  #endregion LibraryShelf

  #region Contains

  /// <summary>
  /// Check whether a code instance is present in the library.
  /// </summary>
  /// <param name="code">The code to check for.</param>
  /// <returns></returns>
  public virtual bool ContainsCode(ICode code) => LockAndInvoke(() => m_codes.Any(c => c.Equals(code)));

  /// <summary>
  /// Check whether a code instance is present in the library.
  /// </summary>
  /// <param name="id">The code id to check for.</param>
  /// <returns></returns>
  public virtual bool ContainsCode(Guid id) => LockAndInvoke(() => m_codes.Any(c => c.Id == id));

  #endregion Contains

  #region FindCode

  /// <summary>
  /// Attempt to find a code that matches the specific instance.
  /// </summary>
  /// <param name="code">Code to look for.</param>
  /// <returns>
  /// Reference to the code in the library that matches the equality condition.
  /// </returns>
  ICode? ILibrary.FindCode(ICode code) => FindCode(code);

  /// <summary>
  /// Attempt to find a code that matches the specific instance.
  /// </summary>
  /// <param name="code">Code to look for.</param>
  /// <returns>
  /// Reference to the code in the library that matches the equality condition.
  /// </returns>
  public virtual TCode? FindCode(ICode code) => LockAndInvoke(() => m_codes.FirstOrDefault(c => c.Equals(code)));

  /// <summary>
  /// Attempt to find a code that matches the specific id.
  /// </summary>
  /// <param name="id">Code id.</param>
  /// <returns>
  /// Reference to the code in the library that matches the equality condition.
  /// </returns>
  ICode? ILibrary.FindCode(Guid id) => FindCode(id);

  /// <summary>
  /// Attempt to find a code that matches the specified id.
  /// </summary>
  /// <param name="id">Code id.</param>
  /// <returns>
  /// Reference to the code in the library that matches the equality condition.
  /// </returns>
  public virtual TCode? FindCode(Guid id) => LockAndInvoke(() => m_codes.FirstOrDefault(c => c.Id == id));

  #endregion FIndCode

  #region Events Handling

  /// <summary>
  /// Raised when the library changes.
  /// </summary>
  public event LibraryEventHandler? Changed;

  /// <summary>
  /// Whether the library raises events.
  /// </summary>
  protected bool m_events;

  /// <summary>
  /// Gets and sets whether the library should raise events.
  /// </summary>
  public virtual bool Events
  {
    get => m_events;
    set
    {
      // The hooks run on every assignment, even when the value does not change.
      m_events = value;
      if (m_events)
        OnEventsEnabled();
      else
        OnEventsDisabled();
    }
  }

  /// <summary>
  /// The library event filter.
  /// </summary>
  protected LibraryEventFilter m_filter;

  /// <summary>
  /// Gets and set the library event filter.
  /// </summary>
  public virtual LibraryEventFilter EventsFilter
  {
    get => m_filter;
    set
    {
      m_filter = value;
      OnEventsFilterChanged();
    }
  }

  #endregion

  #region Signature

  /// <summary>
  /// A basic signature computed from the library's base Uri and the signatures of its codes.
  /// </summary>
  public virtual string Signature => ComputeSignature(this);

  #endregion Signature

  #region Protected Methods

  /// <summary>
  /// Traverse implementation for ILibraryPath instances based types.
  /// </summary>
  /// <param name="path">Path to traverse from.</param>
  /// <returns></returns>
  protected TShelf? TraverseGeneric(ILibraryPath path)
  {
    // The direct cast skips the path lookup, which would otherwise enumerate every path.
    if (path is TPath tpath)
      return Traverse(tpath);
    if (TryFindPath(path, out tpath))
      return Traverse(tpath);
    throw new LibraryPathMissingException(path);
  }

  /// <summary>
  /// Traverse implementation for ILibraryPath instances based types.
  /// </summary>
  /// <param name="path">Path to traverse from.</param>
  /// <param name="filter">Code filter</param>
  /// <returns></returns>
  protected TShelf? TraverseGeneric(ILibraryPath path, ILibraryFilter filter)
  {
    if (path is TPath tpath)
      return Traverse(tpath, filter);
    if (TryFindPath(path, out tpath))
      return Traverse(tpath, filter);
    throw new LibraryPathMissingException(path);
  }

  /// <summary>
  /// Attempt to locate an existing path.
  /// </summary>
  /// <param name="path"></param>
  /// <param name="tpath"></param>
  /// <returns></returns>
  protected bool TryFindPath(ILibraryPath path, out TPath? tpath)
  {
    tpath = default;
    // Matching relies on the path's Equals; the first equal path is returned.
    var found = GetPaths().FirstOrDefault(p => p.Equals(path));
    if (found is not null)
    {
      tpath = found;
      return true;
    }
    return false;
  }

  /// <summary>
  /// Path filtering implementation.
  /// </summary>
  /// <param name="path">Path to filter.</param>
  /// <param name="filter">Filter.</param>
  /// <returns></returns>
  protected bool PathPasses(TPath path, ILibraryFilter filter)
  {
    if (filter.Matches(path))
      return true;

    // Only one level below the path is checked, not deeper descendants.
    return SafeGetPaths(path).Any(filter.Matches) || SafeGetCodes(path).Any(filter.Matches);
  }

  #endregion Protected Methods

  #region ACTIONS - Delegated Security

  /// <summary>
  /// Lock and invoke.
  /// </summary>
  protected T LockAndInvoke<T>(Func<T> action)
  {
    try
    {
      m_lock.EnterWriteLock();
      // The callback runs under the write lock, so it must not wait on another thread that needs
      // this library.
      return action.Invoke();
    }
    finally
    {
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
  }

  /// <summary>
  /// Lock and invoke.
  /// </summary>
  protected void LockAndInvoke(Action action)
  {
    try
    {
      m_lock.EnterWriteLock();
      action.Invoke();
    }
    finally
    {
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
  }

  /// <summary>
  /// Thread-safe call to add a code to the library.
  /// </summary>
  /// <param name="code">Code to evaluate.</param>
  /// <exception cref="ArgumentNullException"></exception>
  protected void LockAndAdd(TCode code)
  {
    if (code is null)
      throw new ArgumentNullException(nameof(code));
    try
    {
      m_lock.EnterWriteLock();
      // OnCodeAdded runs inside the lock; the Changed event fires only after release so handlers
      // can call back into the library.
      m_codes.Add(code);
      OnCodeAdded(code);
    }
    finally
    {
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
    OnLibraryChanged();
  }

  /// <summary>
  /// Thread-safe call to add a collection of codes to the library.
  /// </summary>
  /// <param name="codes">Collection of codes to evaluate and add.</param>
  /// <exception cref="ArgumentNullException"></exception>
  protected void LockAndAdd(IEnumerable<TCode> codes)
  {
    // An empty batch returns early and raises no Changed event; the sequence is enumerated twice,
    // so it must be repeatable.
    if (!codes.Any()) return;

    try
    {
      m_lock.EnterWriteLock();

      // If a hook throws partway through, the codes already added stay and no Changed event fires.
      foreach (var code in codes)
      {
        m_codes.Add(code);
        OnCodeAdded(code);
      }
    }
    finally
    {
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
    OnLibraryChanged();
  }

  /// <summary>
  /// Thread-safe call to remove a code from the library.
  /// </summary>
  /// <param name="code">Code instance to remove.</param>
  /// <exception cref="ArgumentNullException"></exception>
  /// <exception cref="LibraryCodeMissingException"></exception>
  protected void LockAndRemove(TCode code)
  {
    if (code is null)
      throw new ArgumentNullException(nameof(code));
    try
    {
      m_lock.EnterWriteLock();
      // Remove uses the code's Equals, so an equal but different instance also counts; a missing
      // code throws before any hook runs.
      if (!m_codes.Remove(code))
        throw new LibraryCodeMissingException(code.Id);
      OnCodeRemoved(code);
    }
    finally
    {
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
    OnLibraryChanged();
  }

  /// <summary>
  /// Thread-safe calls to remove a collection of codes to the library.
  /// </summary>
  /// <param name="codes"></param>
  /// <exception cref="ArgumentNullException"></exception>
  /// <exception cref="LibraryCodeMissingException"></exception>
  protected void LockAndRemove(IEnumerable<TCode> codes)
  {
    if (!codes.Any()) return;

    try
    {
      m_lock.EnterWriteLock();
      // Codes removed before a missing one stay removed, and the exception skips the Changed
      // event.
      foreach (TCode code in codes)
      {
        if (!m_codes.Remove(code))
          throw new LibraryCodeMissingException(code.Id);
        OnCodeRemoved(code);
      }
    }
    finally
    {
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
    OnLibraryChanged();
  }

  /// <summary>
  /// Thread-safe call to remove a specified code from the library.
  /// </summary>
  /// <param name="id">Id of a code to remove.</param>
  /// <exception cref="ArgumentException"></exception>
  /// <exception cref="LibraryCodeMissingException"></exception>
  protected void LockAndRemove(Guid id)
  {
    // Guid.Empty is rejected because it is never looked up.
    if (id == Guid.Empty)
      throw new ArgumentException("Id can not be empty", nameof(id));

    try
    {
      m_lock.EnterWriteLock();
      // FindCode takes the lock again; this works only because the lock allows recursion.
      if (FindCode(id) is TCode code)
      {
        m_codes.Remove(code);
        OnCodeRemoved(code);
      }
      else throw new LibraryCodeMissingException(id);
    }
    finally
    {
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
    OnLibraryChanged();
  }

  /// <summary>
  /// Thread-safe call to remove a specified collection of codes from the library.
  /// </summary>
  /// <param name="ids">A collection of code ids to remove.</param>
  /// <exception cref="LibraryCodeMissingException"></exception>
  protected void LockAndRemove(IEnumerable<Guid> ids)
  {
    if (!ids.Any()) return;

    try
    {
      m_lock.EnterWriteLock();
      foreach (Guid id in ids)
      {
        TCode? code = FindCode(id);
        if (code is not null)
        {
          m_codes.Remove(code);
          OnCodeRemoved(code);
        }
        else throw new LibraryCodeMissingException(id);
      }
    }
    finally
    {
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
    OnLibraryChanged();
  }

  /// <summary>
  /// Thread-safe call to clear all codes.
  /// </summary>
  protected void LockAndClear()
  {
    try
    {
      m_lock.EnterWriteLock();
      // Hooks run before Clear so each one still sees its code in the list.
      foreach (TCode code in m_codes)
        OnCodeRemoved(code);
      m_codes.Clear();
    }
    finally
    {
      if (m_lock.IsWriteLockHeld)
        m_lock.ExitWriteLock();
    }
    OnLibraryChanged();
  }

  #endregion ACTIONS - Delegated Security

  #region Event Invokers

  /// <summary>
  /// Invoked when a code was successfully added to the library.
  /// </summary>
  /// <param name="code"></param>
  protected virtual void OnCodeAdded(TCode code) { }

  /// <summary>
  /// Invoked when a code was successfully removed from the library.
  /// </summary>
  /// <param name="code"></param>
  protected virtual void OnCodeRemoved(TCode code) { }

  #endregion Event Invokers

  #region Internal Methods

  /// <summary>
  /// Gets a collection of all paths within this library.
  /// </summary>
  protected virtual IEnumerable<TPath> SafeGetPaths()
  {
    // Get a collection of unique uris
    // from library codes and convert them to paths.
    return GetPathUris()
    .Select(u => CreatePath(u));
  }

  /// <summary>
  /// Gets a collection of paths starting from the specified host path.
  /// </summary>
  /// <param name="path">A host library path.</param>
  protected virtual IEnumerable<TPath> SafeGetPaths(TPath path)
  {
    return GetPathChildUris(path.Uri)
    .Select(u => CreatePath(u));
  }

  /// <summary>
  /// Gets a collection of codes in this library.
  /// </summary>
  protected virtual IEnumerable<TCode> SafeGetCodes() => m_codes.AsEnumerable();

  /// <summary>
  /// Gets a collection of codes starting from the specified host path.
  /// </summary>
  /// <param name="path">A host library path.</param>
  protected virtual IEnumerable<TCode> SafeGetCodes(TPath path)
  {
    // Early out code check for root uri
    if (path.Uri.Equals(m_rootUri))
      return SafeGetCodes();

    // KEEP THIS: relative paths don't have a full path (like URI absolute paths) so `IsBaseOf` checks against hrefs, not paths.

    // Absolute code uri are normalized to a relative path with respects to the library.
    // To check if a code is contained within a path, we need to make sure that the path
    // is converted to an absolute if it is relative.

    var pathUri = path.Uri;
    if (!path.Uri.IsAbsoluteUri) // ah, it is a relative uri.
    {
      // A relative path cannot be made absolute against a base that is the root uri itself, so it
      // is compared as it stands.
      if (Base.Equals(m_rootUri))
        // We can not have a full uri path since this library
        // has a root uri as its base. So, lets leave it as is.
        pathUri = path.Uri;
      else
        // We need to convert the path to an absolute uri.
        pathUri = new Uri(Base, path.Uri);
    }

    // IsBaseOf matches any depth below the path, unlike the direct-parent rule in
    // SafeTraverseCodes.
    return SafeGetCodes()
      .Where(c => c.Uri != null) // Sanity check for code with no uri.
      .Where(c => pathUri.IsBaseOf(c.Uri));
  }

  /// <summary>
  /// Gets a collection of all paths starting from the specified host path, all the way to the library's root.
  /// </summary>
  /// <param name="path">A host library path.</param>
  /// <example>
  /// Any/A/C will generate a collection containing Any/A, Any, and ./ (the library root, which is never returned).
  /// </example>
  protected virtual IEnumerable<TPath> SafeTraversePaths(TPath path)
  {
    // If a code is in a topmost path, then we set the returned
    // path to the top most path uri.
    var uris = GetPathUris(path.Uri)
      // Force converting a subpath to its parent.
      // -> TopMost-SubPath-Final yields TopMost
      .Select(u => u.GetTopMostUri(path.Uri))
      .Where(u => !Storage.StorageExtensions.EmptyUri.Equals(u))
      .ToHashSet();

    return uris.Select(u => CreatePath(u));
  }

  /// <summary>
  /// Gets a collection of all codes whose parent path is the specified host path.
  /// </summary>
  /// <param name="path">A host library path.</param>
  /// <example>
  /// Any/A/C will generate a collection containing codes that are in the Any/A/C path.
  /// </example>
  protected virtual IEnumerable<TCode> SafeTraverseCodes(TPath path)
  {
    // Only codes whose parent equals the path exactly are included, so codes in subfolders are
    // left out.
    return SafeGetCodes().Where(c => GetCodeUri(c).GetParentUri().Equals(path.Uri));
  }

  #endregion Internal Methods

  #region PRIVATE Methods

  /// <summary>
  /// Computes a library path collection uri from the library's codes.
  /// </summary>
  /// <returns></returns>
  protected IEnumerable<Uri> GetPathUris(Uri? excludeUri = null)
  {
    // Our starting collection must start in the root, as root uri
    // is never returned by the 'GetParentUri` method below.
    var uris = new HashSet<Uri>() { m_rootUri };
    foreach (var code in m_codes)
    {
      // For relative uris, return the  path or a `./` for root.
      var uri = code.Uri.GetParentUri();
      // Folders inside Base are stored relative, so the same folder from absolute and relative
      // code uris produces one entry.
      if (Base.IsBaseOf(uri))
        uris.Add(Base.GetRelativeUri(uri));
      else
        uris.Add(uri);
    }
    if (excludeUri is not null)
      uris.Remove(excludeUri);
    return uris;
  }

  /// <summary>
  /// Computes a library path collection uri from the library's codes.
  /// </summary>
  /// <returns></returns>
  protected IEnumerable<Uri> GetPathChildUris(Uri baseUri)
  {
    var uris = new HashSet<Uri>();
    foreach (var code in m_codes)
    {
      var uri = code.Uri.GetParentUri();
      if (baseUri.IsBaseOf(uri))
      {
        uris.Add(baseUri.GetRelativeUri(uri));
      }
    }
    // The base itself is removed so only descendants are returned.
    uris.Remove(baseUri);
    return uris;
  }

  #endregion PRIVATE Methods

  #region VIRTUALS

  /// <summary>
  /// Invoked when the library event filter has changed.
  /// </summary>
  protected virtual void OnEventsFilterChanged() { }

  /// <summary>
  /// Invoked when library events have been enabled.
  /// </summary>
  protected virtual void OnEventsEnabled() { }

  /// <summary>
  /// Invoked when library events have been disabled.
  /// </summary>
  protected virtual void OnEventsDisabled() { }

  /// <summary>
  /// Invoked when the library content has changed.
  /// </summary>
  protected virtual void OnLibraryChanged()
  {
    // Changed is raised only while Events is on; the filter value is not applied here.
    if (m_events)
      Changed?.Invoke(this);
  }

  #endregion VIRTUALS


  #region Code Related Methods

  private Uri GetCodeUri(TCode code)
  {
    // A code with no uri is placed by its title as a relative uri at the root.
    if (code.Uri is null)
      return new Uri(code.Title, UriKind.Relative);
    if (code.Uri.IsAbsoluteUri)
    {
      if (Base.IsBaseOf(code.Uri))
        return Base.GetRelativeUri(code.Uri);
      // else
      return code.Uri;
    }
    // else
    return code.Uri;
  }
  #endregion Code Related Methods

  #region Equality and Comparison

  /// <summary>
  /// Returns true if this library base is equal to the other library base.
  /// </summary>
  /// <param name="other"></param>
  /// <returns></returns>
  public virtual bool Equals(ILibrary? other)
  {
    if (other is null)
      return false;
    // Libraries with the same Base are equal whatever codes they hold, and the hash uses Base to
    // match.
    return Base.Equals(other.Base);
  }

  /// <summary>
  /// Returns true if this library is equal to the library base.
  /// </summary>
  /// <param name="obj"></param>
  /// <returns></returns>
  public override bool Equals(object? obj)
  {
    if (obj is null)
      return false;
    if (ReferenceEquals(this, obj))
      return true;
    return Equals(obj as ILibrary);
  }

  /// <summary>
  /// Returns a hash code based on the base uri.
  /// </summary>
  /// <returns></returns>
  public override int GetHashCode() => Base.GetHashCode();

  #endregion

  #region Serialization

  /// <summary>
  /// Read this API instance.
  /// </summary>
  /// <param name="reader"></param>
  public virtual void Read(Serialization.IReader reader)
  {
    ReadBase(reader, "base");
    ReadCodes(reader, "codes");
  }

  /// <summary>
  /// Reads the Base data and sets the library base accordingly.
  /// </summary>
  /// <param name="reader"></param>
  /// <param name="name"></param>
  protected void ReadBase(Serialization.IReader reader, string name)
  {
    Base = reader.ReadUri(name);
  }

  /// <summary>
  /// Reads the Codes data and sets the library codes accordingly.
  /// </summary>
  /// <param name="reader"></param>
  /// <param name="name"></param>
  protected void ReadCodes(Serialization.IReader reader, string name)
  {
    TCode[] codes = reader.ReadArray<TCode>(name);
    // The read array replaces the codes outright, without the lock and without add, remove or
    // Changed notifications.
    m_codes = [.. codes];
  }

  /// <summary>
  /// Writes this API instance.
  /// </summary>
  /// <param name="writer"></param>
  public virtual void Write(Serialization.IWriter writer)
  {
    WriteBase(writer, "base");
    WriteCodes(writer, "codes");
  }

  /// <summary>
  /// Writes the Base data.
  /// </summary>
  /// <param name="writer"></param>
  /// <param name="name"></param>
  protected void WriteBase(Serialization.IWriter writer, string name)
  {
    writer.WriteUri(name, Base);
  }

  /// <summary>
  /// Writes the Codes data.
  /// </summary>
  /// <param name="writer"></param>
  /// <param name="name"></param>
  protected void WriteCodes(Serialization.IWriter writer, string name)
  {
    writer.WriteArray(name, m_codes);
  }

  #endregion
}
