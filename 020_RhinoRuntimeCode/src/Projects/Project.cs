using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Projects
{
  /// <summary>
  /// Defines a project within Rhino
  /// </summary>
  public abstract class Project<TCode, TPath, TIdentity, TSettings, TLibraries, TResources>
    : Library<ProjectShelf<TCode, TPath>, TPath, TCode>, IProject
      where TCode : ProjectCode
      where TPath : ProjectPath
      where TIdentity : ProjectIdentity, new()
      where TSettings : ProjectSettings, new()
      where TLibraries : ProjectLibraries, new()
      where TResources : ProjectResources, new()
  {
    #region  Protected fields

    protected IStorage m_storage;

    /// <summary>
    /// Provides the unique identifier for the project
    /// </summary>
    protected Guid m_id = Guid.Empty;

    /// <summary>
    /// Provides the libraries within the project
    /// </summary>
    protected TLibraries m_plibraries = new TLibraries();

    /// <summary>
    /// Provides the resources within the project
    /// </summary>
    protected TResources m_presources = new TResources();

    #endregion Protected fields

    #region  Unique identifier

    /// <summary>
    /// Gets or sets the <see cref="Guid">unique id</see>
    /// </summary>
    public Guid Id
    {
      get => m_id;

      set
      {
        m_id = value;
        // Base follows Id, so every Id assignment, including those from the constructors and
        // ReadId, rebuilds it. The trailing slash makes relative URIs resolve inside the project
        // folder rather than replace its last segment.
        Base = new Uri(RhinoCode.Base, "projects/" + Id.ToString().ToLower() + "/");
      }
    }

    #endregion Unique identifier

    #region  Identity

    /// <summary>
    /// Identity <see cref="IProjectIdentity"/>
    /// </summary>
    public abstract TIdentity Identity { get; protected set; }

    ProjectIdentity IProject.Identity => Identity;

    #endregion Identity

    #region  Settings

    /// <summary>
    /// Settings <see cref="ProjectSettings"/>
    /// </summary>
    public abstract TSettings Settings { get; protected set; }
    ProjectSettings IProject.Settings => Settings;

    #endregion Settings

    #region  Server

    /// <summary>
    /// Gets the <see cref="IProjectServer"/> that serves this project
    /// </summary>
    public abstract IProjectServer Server { get; }

    #endregion Server

    #region  Data construction

    /// <summary>
    /// Constructs a new project object
    /// </summary>
    [DataConstructor]
    protected Project()
      => Id = Guid.NewGuid();

    /// <summary>
    /// Constructs a new project object
    /// </summary>
    /// <param name="id">The unique id of the project</param>
    protected Project(Guid id)
      => Id = id;

    /// <summary>
    /// Constructs a new project object
    /// </summary>
    /// <param name="id">The unique id of the project</param>
    /// <param name="codes">The child code within the project</param>
    protected Project(Guid id, IEnumerable<TCode> codes)
    {
      Id = id;
      // The codes are copied into a new list, so later changes to the caller's collection do not
      // affect the project.
      m_codes = new List<TCode>(codes);
    }

    #endregion Data construction

    #region Querying support

    /// <summary>
    /// Queries the project for the revised language specifications of the children within the project
    /// </summary>
    /// <returns>The enumerable <see cref="LanguageSpec"/></returns>
    public virtual IEnumerable<LanguageSpec> QueryLanguageSpecs()
    {
      // Code specs come first, then library specs; duplicates are not removed. The sequence is
      // lazy and reads Libraries when enumerated.
      foreach (var spec in GetCodes().Select(c => c.LanguageSpec))
        yield return spec;

      foreach(var spec in Libraries.Select(l => l.LanguageSpec))
        yield return spec;
    }

    #endregion Querying support

    #region  Libraries

    /// <summary>
    /// Event raised when the project libraries are set
    /// </summary>
    public event ProjectEventHandler<ProjectLibrariesSetEventArgs> LibrariesSet;

    ProjectLibraries IProject.Libraries => Libraries;

    /// <summary>
    /// Gets or sets the project <see cref="Libraries"/>
    /// </summary>
    public TLibraries Libraries
    {
      get => m_plibraries;

      protected set
      {
        // Reference comparison on the generic type; assigning the same instance raises no event.
        // The event carries the previous value.
        if (m_plibraries == value)
          return;
        var prev = m_plibraries;
        m_plibraries = value;
        LibrariesSet?.Invoke(this, new ProjectLibrariesSetEventArgs(prev));
      }
    }

    #endregion Libraries

    #region  Resources

    /// <summary>
    /// Event raised when the project resources are set
    /// </summary>
    public event ProjectEventHandler<ProjectResourcesSetEventArgs> ResourcesSet;
    ProjectResources IProject.Resources => Resources;

    /// <summary>
    /// Gets or sets the project <see cref="Resources"/>
    /// </summary>
    public TResources Resources
    {
      get => m_presources;
      protected set
      {
        // Reference comparison; assigning the same instance raises no event. The event carries the
        // previous value.
        if (m_presources == value)
          return;
        var prev = m_presources;
        m_presources = value;
        ResourcesSet?.Invoke(this, new ProjectResourcesSetEventArgs(prev));
      }
    }

    #endregion Resources

    #region Addition

    /// <summary>
    /// Codes of another type are converted through CreateCode before being added.
    /// </summary>
    ProjectCode IProject.Add(ICode code)
      => code is TCode tcode
      ? Add(tcode)
      : Add(CreateCode(code));

    /// <summary>
    /// Adds a code to the project
    /// </summary>
    /// <param name="code">A <see cref="ICode"/> to add</param>
    /// <returns>The <see cref="TCode"/> added</returns> 
    public abstract TCode Add(TCode code);

    ProjectCode IProject.Add(ProjectPath path, ICode code)
    {
      if (path is TPath tpath)
      {
        return code is TCode tcode
        ? Add(tpath, tcode)
        : Add(tpath, CreateCode(code));
      }
      // A path of the wrong type always throws; the code is never added.
      throw new ArgumentTypeException(nameof(path), typeof(TPath));
    }

    /// <summary>
    /// Adds a code to the project
    /// </summary>
    /// <param name="path">The <see cref="TPath"/> to add the code to</param>
    /// <param name="code">A <see cref="ICode"/> to add</param>
    /// <returns>The <see cref="TCode"/> added</returns> 
    public abstract TCode Add(TPath path, TCode code);

    /// <summary>
    /// Creates a project code from the <see cref="ICode"/> provided
    /// </summary>
    /// <param name="code">The <see cref="ICode"/> to create from</param>
    /// <returns>The created <see cref="TCode"/></returns>
    protected abstract TCode CreateCode(ICode code);

    #endregion Addition

    #region Relink

    ProjectCode IProject.Relink(Guid id, Uri uri)
      => Relink(id, uri);

    /// <summary>
    /// Relinks a code within the project to reference resources in another <see cref="IProject"/>
    /// </summary>
    /// <param name="id">The identifier of the code to find</param>
    /// <param name="uri">The <see cref="Uri"/> to assign</param>
    /// <returns>The relinked <see cref="ProjectCode"/></returns>
    public abstract TCode Relink(Guid id, Uri uri);

    #endregion Relink

    #region  Remove

    ProjectCode IProject.Remove(Guid id)
      => Remove(id);

    /// <summary>
    /// Removes a code within the project
    /// </summary>
    /// <param name="id">The identifier of the code to remove</param>
    /// <returns>The removed <see cref="ProjectCode"/></returns>
    public abstract TCode Remove(Guid id);

    #endregion

    #region  Finding

    /// <summary>
    /// Unlike the Guid overload, a code of another type, or null, throws rather than returning
    /// null.
    /// </summary>
    ProjectCode IProject.Find(ICode code)
      => code is TCode tcode
      ? Find(tcode)
      : throw new ArgumentTypeException(nameof(code), typeof(TCode));

    /// <summary>
    /// Finds a code within the library
    /// </summary>
    /// <param name="code">The code to find</param>
    /// <returns></returns>
    public TCode Find(TCode code) => FindCode(code);

    ProjectCode IProject.Find(Guid id) => Find(id);

    /// <summary>
    /// Finds a code within the program by id
    /// </summary>
    /// <param name="id">The identifier of the code to find</param>
    /// <returns>The <see cref="ProjectCode"/></returns>
    public TCode Find(Guid id) => FindCode(id);

    #endregion Finding

    #region  Ordering

    public virtual void Promote(Guid id)
    {
      var code = Find(id);
      if (code is null)
        return;

      m_lock.EnterWriteLock();
      try
      {
        // Find runs before the write lock is taken; the list position is looked up again under the
        // lock.
        var index = m_codes.IndexOf(code);
        m_codes.RemoveAt(index);
        index--;
        // The index is clamped at zero, so promoting the first entry leaves it first. For example,
        // index 0 becomes -1 and is then inserted at 0.
        m_codes.Insert(index <= 0 ? 0 : index, code);
      }
      finally
      {
        if (m_lock.IsWriteLockHeld)
          m_lock.ExitWriteLock();
      }
      OnLibraryChanged();
    }

    public virtual void Demote(Guid id)
    {
      var code = Find(id);
      if (code is null)
        return;

      m_lock.EnterWriteLock();
      try
      {
        var index = m_codes.IndexOf(code);
        m_codes.RemoveAt(index);
        index++;
        // After RemoveAt the list is one shorter, so moving the last entry gives index == Count
        // and it is inserted at the end. For example, with Count 5 and index 4, RemoveAt leaves
        // Count 4 and index 5 is clamped to 4.
        m_codes.Insert(index >= m_codes.Count ? m_codes.Count : index, code);
      }
      finally
      {
        if (m_lock.IsWriteLockHeld)
          m_lock.ExitWriteLock();
      }
      OnLibraryChanged();
    }

    #endregion Ordering

    #region  Packaging

    /// <summary>
    /// Gets the available package builds for the project
    /// </summary>
    public abstract IEnumerable<ProjectPackageBuild> PackageBuilds { get; }

    /// <summary>
    /// Gets the available package servers for the project
    /// </summary>
    public abstract IEnumerable<ProjectPackageServer> PackageServers { get; }

    /// <summary>
    /// Packages the project using the build provided
    /// </summary>
    public abstract void Package(Host host, ProjectPackageBuild build, IProgress<ProgressReport> progress);

    /// <summary>
    /// Previews the package of the project using the build provided
    /// </summary>
    public abstract void Preview(Host host, ProjectPackageBuild build, IProgress<ProgressReport> progress);

    /// <summary>
    /// Publishes the package of the project to the server provided
    /// </summary>
    public abstract Task Publish(Host host, ProjectPackageBuild build, ProjectPackageServer server, IProgress<ProgressReport> progress);

    #endregion Packaging

    #region  ILibrary<ProjectPath, ProjectCode> implementation

    IEnumerable<ProjectPath> ILibrary<ProjectPath, ProjectCode>.GetPaths()
      => GetPaths();

    IEnumerable<ProjectPath> ILibrary<ProjectPath, ProjectCode>.GetPaths(ProjectPath path)
      => path is TPath tpath
      ? GetPaths(tpath)
      : throw new ArgumentTypeException(nameof(path), typeof(TPath));

    IEnumerable<ProjectCode> ILibrary<ProjectCode>.GetCodes() => GetCodes();
    IEnumerable<ProjectCode> ILibrary<ProjectCode>.GetCodes(ILibraryPath path)
      => path is TPath tpath
      ? GetCodes(tpath)
      : throw new ArgumentTypeException(nameof(path), typeof(TPath));

    IEnumerable<ProjectCode> ILibrary<ProjectPath, ProjectCode>.GetCodes(ProjectPath path)
      => path is TPath tpath
      ? GetCodes(tpath)
      : throw new ArgumentTypeException(nameof(path), typeof(TPath));

    ILibraryShelf<ILibraryPath, ProjectCode> ILibrary<ProjectCode>.Traverse() => Traverse();
    ILibraryShelf<ProjectPath, ProjectCode> ILibrary<ProjectPath, ProjectCode>.Traverse() => Traverse();
    IProjectShelf ILibrary<IProjectShelf, ProjectPath, ProjectCode>.Traverse() => Traverse();

    ILibraryShelf<ILibraryPath, ProjectCode> ILibrary<ProjectCode>.Traverse(ILibraryFilter filter) => Traverse(filter);
    ILibraryShelf<ProjectPath, ProjectCode> ILibrary<ProjectPath, ProjectCode>.Traverse(ILibraryFilter filter) => Traverse(filter);
    IProjectShelf ILibrary<IProjectShelf, ProjectPath, ProjectCode>.Traverse(ILibraryFilter filter) => Traverse(filter);

    ILibraryShelf<ILibraryPath, ProjectCode> ILibrary<ProjectCode>.Traverse(ILibraryPath path) => TraverseGeneric(path);
    ILibraryShelf<ProjectPath, ProjectCode> ILibrary<ProjectPath, ProjectCode>.Traverse(ILibraryPath path) => TraverseGeneric(path);
    IProjectShelf ILibrary<IProjectShelf, ProjectPath, ProjectCode>.Traverse(ILibraryPath path) => TraverseGeneric(path);

    ILibraryShelf<ILibraryPath, ProjectCode> ILibrary<ProjectCode>.Traverse(ILibraryPath path, ILibraryFilter filter) => TraverseGeneric(path, filter);
    ILibraryShelf<ProjectPath, ProjectCode> ILibrary<ProjectPath, ProjectCode>.Traverse(ILibraryPath path, ILibraryFilter filter) => TraverseGeneric(path, filter);
    IProjectShelf ILibrary<IProjectShelf, ProjectPath, ProjectCode>.Traverse(ILibraryPath path, ILibraryFilter filter) => TraverseGeneric(path, filter);

    ProjectCode ILibrary<ProjectCode>.FindCode(ICode code) => FindCode(code);
    ProjectCode ILibrary<ProjectCode>.FindCode(Guid id) => FindCode(id);

    #endregion ILibrary<ProjectPath, ProjectCode> implementation

    #region  Shelf creation

    /// <summary>
    /// Creates a shelf for the library
    /// </summary>
    /// <param name="path">The path of the shelf in the library</param>
    /// <param name="paths">The child paths for the shelf</param>
    /// <param name="codes">The child code for the shelf</param>
    /// <returns>The <see cref="ILibraryShelf{TSelf}"/> initialized with the child paths and code</returns>
    protected sealed override ProjectShelf<TCode, TPath> CreateShelf(TPath path, IEnumerable<TPath> paths, IEnumerable<TCode> codes)
      => new ProjectShelf<TCode, TPath>(path, paths, codes);

    #endregion Shelf creation

    #region Code changes

    /// <summary>
    /// Every code change is reported as a change of the whole library; the id is not used here.
    /// </summary>
    protected virtual void OnCodeChanged(Guid id) => OnLibraryChanged();

    #endregion Code changes

    #region Serialization support

    /// <summary>
    /// Reads serialized data for the project
    /// </summary>
    /// <param name="reader">An <see cref="IReader"/> implementation that provides serialization support</param>
    public override void Read(IReader reader)
    {
      // Id is read first, so Base reflects the stored id before the remaining members are read.
      // The member names must stay in step with Write.
      ReadId(reader, "id");
      ReadIdentity(reader, "identity");
      ReadSettings(reader, "settings");
      ReadCodes(reader, "codes");
      ReadLibraries(reader, "libraries");
      ReadResources(reader, "resources");
    }

    /// <summary>
    /// Reads the unique id for the project
    /// </summary>
    /// <param name="reader">An <see cref="IReader"/> implementation that provides serialization support</param>
    /// <param name="name">The name of the <see cref="Id"/> member to read</param>
    protected virtual void ReadId(IReader reader, string name)
      => Id = reader.ReadGuid(name);

    /// <summary>
    /// Read <see cref="Identity"/>
    /// </summary>
    /// <param name="reader">An <see cref="IReader"/> implementation that provides serialization support</param>
    /// <param name="name">The name of the <see cref="Identity"/> member to read</param>
    protected virtual void ReadIdentity(IReader reader, string name)
      => Identity = reader.Read<TIdentity>(name);

    /// <summary>
    /// Reads <see cref="Settings"/> of the settings
    /// </summary>
    /// <param name="reader">An <see cref="IReader"/> implementation that provides serialization support</param>
    /// <param name="name">The name of the <see cref="Settings"/> member to read</param>
    protected virtual void ReadSettings(IReader reader, string name)
      => Settings = reader.Read<TSettings>(name);

    /// <summary>
    /// Read the <see cref="Libraries"/> of the project
    /// </summary>
    /// <param name="reader">An <see cref="IReader"/> implementation that provides serialization support</param>
    /// <param name="name">The name of the <see cref="Libraries"/> member to read</param>
    protected virtual void ReadLibraries(IReader reader, string name)
    {
      // Libraries are optional in the data; when absent the current instance is kept and
      // LibrariesSet is not raised.
      if (reader.TryRead<TLibraries>(name, out var libraries))
        Libraries = libraries;
    }

    /// <summary>
    /// Reads the <see cref="Resources"/> of the project
    /// </summary>
    /// <param name="reader">An <see cref="IReader"/> implementation that provides serialization support</param>
    /// <param name="name">The name of the <see cref="Resources"/> member to read</param>
    protected virtual void ReadResources(IReader reader, string name)
    {
      if (reader.TryRead<TResources>(name, out var resources))
        Resources = resources;
    }

    /// <summary>
    /// Writes serialized data for the project
    /// </summary>
    public override void Write(IWriter writer)
    {
      WriteId(writer, "id");
      WriteIdentity(writer, "identity");
      WriteSettings(writer, "settings");
      WriteCodes(writer, "codes");
      WriteLibraries(writer, "libraries");
      WriteResources(writer, "resources");
    }

    /// <summary>
    /// Writes the unique id for the project
    /// </summary>
    /// <param name="writer">An <see cref="IWriter"/> implementation that provides serialization support</param>
    /// <param name="name">The name of the <see cref="Id"/> member to write</param>
    protected virtual void WriteId(IWriter writer, string name)
      => writer.WriteGuid(name, Id);

    /// <summary>
    /// Write the <see cref="Identity"/>
    /// </summary>
    /// <param name="writer">An <see cref="IWriter"/> implementation that provides serialization support</param>
    /// <param name="name">The name of the <see cref="Identity"/> member to write</param>
    protected virtual void WriteIdentity(IWriter writer, string name)
      => writer.Write<TIdentity>(name, Identity);

    /// <summary>
    /// Writes the <see cref="Settings"/> of the settings
    /// </summary>
    /// <param name="writer">An <see cref="IWriter"/> implementation that provides serialization support</param>
    /// <param name="name">The name of the <see cref="Settings"/> member to write</param>
    protected virtual void WriteSettings(IWriter writer, string name)
      => writer.Write<TSettings>(name, Settings);

    /// <summary>
    /// Write the <see cref="Libraries"/> of the project
    /// </summary>
    /// <param name="writer">An <see cref="IWriter"/> implementation that provides serialization support</param>
    /// <param name="name">The name of the <see cref="Libraries"/> member to write</param>
    protected virtual void WriteLibraries(IWriter writer, string name)
    {
      // Empty libraries are omitted; ReadLibraries tolerates the missing member and keeps its
      // default.
      if (Libraries.Any())
        writer.Write<TLibraries>(name, Libraries);
    }

    /// <summary>
    /// Writes the <see cref="Resources"/> of the project
    /// </summary>
    /// <param name="writer">An <see cref="IWriter"/> implementation that provides serialization support</param>
    /// <param name="name">The name of the <see cref="Resources"/> member to write</param>
    protected virtual void WriteResources(IWriter writer, string name)
    {
      // Empty resources are omitted, matching the optional read in ReadResources.
      if (Resources.Any())
        writer.Write<TResources>(name, Resources);
    }

    /// <summary>
    /// Writes the project into storage data based on the current state
    /// </summary>
    /// <param name="currentState">The current <see cref="StorageState"/></param>
    /// <param name="context">The <see cref="StorableSerializerContext"/> of the write</param>
    /// <returns>The written <see cref="StorageData"/></returns>
    protected abstract StorageData Write(StorageState currentState, StorableSerializerContext context);

    /// <summary>
    /// Reads the project from the storage state provided
    /// </summary>
    /// <param name="currentState">The <see cref="StorageState"/> to read</param>
    protected abstract void Read(StorageState currentState);

    #endregion Serialization support

    #region Activity

    public StageStorage StageStorage { get; private set; } = new StageStorage();

    public StageStatus StoredStageStatus
    {
      get
      {
        var loadedState = StageStorage.Load();
        // Same signature comparison as StoredStatus, but the stage is read with Load rather than
        // TryLoad, so a failing stage load throws out of this getter.
        var newState = this.Write(loadedState, StorableSerializerContext.StageSignatureCheck);
        return newState.Signature == loadedState.Data.Signature
          ? StageStatus.Current
          : StageStatus.Expired;

      }
    }

    /// <summary>
    /// Stages the current state of the project
    /// </summary>
    public void Stage()
    {
      // The stage is written against its last state and stored before OnStaged runs.
      StageStorage.Store(this.Write(StageStorage.LastState, StorableSerializerContext.Stage));
      OnStaged();
    }

    public void UnStage(StageStorage stageStorage)
    {
      // A null stage storage is ignored and the current one is kept.
      if (stageStorage is not null)
      {
        StageStorage = stageStorage;
        UnStage();
      }
    }

   

    public void UnStage(Uri stageStorageUri)
    {
      // A URI with no file behind it is ignored silently.
      if (File.Exists(stageStorageUri.ToNormPath()))
        UnStage(new StageStorage(stageStorageUri));
    }

    public void UnStage()
    {
      // The staged state is read before OnUnStaged and the library-changed notification, so
      // handlers see the restored content.
      var loadedState = StageStorage.Load();
      Read(loadedState);
      OnUnStaged();
      OnLibraryChanged();
    }

    protected virtual void OnStaged()
    {
    }

    protected virtual void OnUnStaged()
    {
    }

    #endregion Activity

    #region Storage implementation

    public bool HasStorage => Storage != null;

    public StorageStatus StoredStatus
    {
      get
      {
        if (Storage is null)
          return StorageStatus.NotStored;

        if (Storage.IsExpired)
          return StorageStatus.Expired;

        if (Storage.IsDeleted)
          return StorageStatus.Deleted;

        // A storage that cannot load reports NotStored rather than throwing. IsExpired is checked
        // before IsDeleted, so a storage flagged as both reports Expired.
        if (Storage.TryLoad(out var loadedState))
        {
          // The project is written against the loaded state using the signature-check context, and
          // only the signatures are compared. Equal signatures mean the stored copy matches the
          // current in-memory state.
          var newState = this.Write(loadedState, StorableSerializerContext.StorageSignatureCheck);
          return newState.Signature == loadedState.Data.Signature
          ? StorageStatus.Current
          : StorageStatus.Expired;
        }

        return StorageStatus.NotStored;
      }
    }


    /// <summary>
    /// Event raised when storage is set
    /// </summary>
    public event ProjectEventHandler<StorageSetEventArgs> StorageSet;

    /// <summary>
    /// Get an <see cref="IStorage"/> for the program
    /// </summary>
    public IStorage Storage
    {
      get => m_storage;
      private set
      {
        var old = m_storage;
        m_storage = value;
        // StorageSet fires when a storage is first attached, or when an attached one is replaced
        // or cleared to null. Assigning null while already detached, or assigning the same
        // instance again, raises nothing.
        if ((old is null && value != null) || (old != null && old != m_storage))
          OnStorageSet(new StorageSetEventArgs(old));
      }
    }

    /// <summary>
    /// <para>Loads the info from the current <see cref="IStorage"/>.</para>
    /// <para>Throws exceptions if missing, errors exist or the load fails.</para>
    /// </summary>
    /// <exception cref="StorageMissingException">Thrown when <see cref="Storage"/> is null</exception>
    /// <exception cref="StorageException">Thrown when </exception>
    /// <exception cref="FileNotFoundException">Thrown if no file is found at the path specified</exception>
    /// <exception cref="UnauthorizedAccessException">Thrown if the caller does not have permission to read the file</exception>
    public void Load()
    {
      // Without attached storage this throws instead of returning; use TryLoad for a false result.
      if (Storage is null)
        throw new StorageMissingException(this);

      Load(Storage);
    }

    /// <summary>
    /// <para>Load the contents of this project from storage in the specified <see cref="IStorage"/></para>
    /// <para>Throws exceptions if missing, errors exist or the load fails.</para>
    /// </summary>
    /// <exception cref="ArgumentNullException">Thrown if the storage provided is null</exception>
    /// <exception cref="StorageException">Thrown when </exception>
    /// <exception cref="FileNotFoundException">Thrown if no file is found at the path specified</exception>
    /// <exception cref="UnauthorizedAccessException">Thrown if the caller does not have permission to read the file</exception>
    public void Load(IStorage storage)
    {
      if (storage is null)
        throw new ArgumentNullException(nameof(storage));

      // Storage is assigned only after Read returns. If storage.Load or Read throws, the previous
      // Storage is kept and StorageSet is not raised.
      Read(storage.Load());

      Storage = storage;

      OnLibraryChanged();
    }

    /// <summary>
    /// <para>Try to load the contents of this <see cref="Project"/> from <see cref="Storage"/></para>
    /// </summary>
    /// <returns>True if successful, otherwise false</returns>
    public bool TryLoad()
      => Storage != null && TryLoad(Storage);

    /// <summary>
    /// <para>Try to load the contents of this <see cref="Project"/> from the <see cref="IStorage"/> provided</para>
    /// </summary>
    /// <returns>True if successful, otherwise false</returns>
    /// <exception cref="ArgumentNullException">Thrown if the storage provided is null</exception>
    public bool TryLoad(IStorage storage)
    {
      // A null argument still throws. Any other failure from Load is swallowed and reported as
      // false.
      if (storage is null)
        throw new ArgumentNullException(nameof(storage));
      try
      {
        Load(storage);
        return true;
      }
      catch { }
      return false;
    }

    public void Revert(StorageState storageState)

    {
      if (storageState is null)
        throw new ArgumentNullException(nameof(storageState));

      if (Storage is IStorage storage)
      {
        // The storage is restored before the project reads the state, so both end up holding the
        // same state. Without attached storage this throws StorageMissingException and nothing is
        // read.
        storage.Restore(storageState);
        Read(storageState);
        OnLibraryChanged();
      }

      else
        throw new StorageMissingException(this);
    }

    public bool TryRevert(StorageState storageState)
    {
      // A null state throws even here. Failures from Revert, including missing storage, return
      // false.
      if (storageState is null)
        throw new ArgumentNullException(nameof(storageState));
      try
      {
        Revert(storageState);
        return true;
      }
      catch { }
      return false;
    }

    /// <summary>
    /// Stores the current <see cref="Project"/> to the <see cref="IStorage"/>.
    /// </summary>
    /// <exception cref="StorageException">Thrown when storage has issues</exception>
    public void Store()
    {
      if (Storage is IStorage storage)
        Store(storage);

      else
        throw new StorageMissingException(this);
    }

    /// <summary>
    /// Stores the current <see cref="Project"/> to the <see cref="IStorage"/>.
    /// </summary>
    /// <exception cref="StorageException">Thrown when storage has issues</exception>
    public void Store(IStorage storage)
    {
      if (storage is null)
        throw new ArgumentNullException(nameof(storage));
      // Checks run in order: null, read-only storage, then read-only filter. Nothing is written if
      // any of them fails.
      if (storage.IsReadOnly)
        throw new ReadOnlyStorageException();

      // Only the first server filter that matches this storage is consulted. A read-only match
      // blocks the write even when the storage itself is not read-only.
      var filter = Server.StorageFilters.FirstOrDefault(f => f.Matches(storage));

      if (filter != null && filter.IsReadOnly)
        throw CreateReadOnlyFilterException(filter);

      // Storage is attached only after Store succeeds, so a failed write leaves the previous
      // attachment and raises no StorageSet.
      storage.Store(this.Write(storage.LastState, StorableSerializerContext.Store));
      Storage = storage;
    }

    /// <summary>
    /// Try to store the current <see cref="Project"/> to <see cref="Storage"/>.
    /// </summary>
    /// <returns>True if successful, otherwise false</returns>
    /// <exception cref="StorageException">Thrown when storage has issues</exception>
    public bool TryStore()
      => Storage != null && TryStore(Storage);

    /// <summary>
    /// Try to store the current <see cref="Project"/> to the <see cref="IStorage"/>.
    /// </summary>
    /// <returns>True if successful, otherwise false</returns>
    /// <exception cref="ArgumentNullException">Thrown if the storage provided is null</exception>
    public bool TryStore(IStorage storage)
    {
      if (storage is null)
        throw new ArgumentNullException(nameof(storage));
      // A null argument still throws. Every failure from Store, including read-only storage, is
      // swallowed and reported as false.
      try
      {
        Store(storage);
        return true;
      }
      catch { }
      return false;
    }

    /// <summary>
    /// Only detaches; stored data is left in place. Raises StorageSet when a storage was attached.
    /// </summary>
    public void Unstore() => Storage = null;

    public bool TryUnstore()
    {
      // Exceptions thrown by StorageSet handlers are swallowed here. Storage is already null by
      // the time they run.
      try
      {
        Storage = null;
        return true;
      }
      catch { }
      return false;
    }

    /// <summary>
    /// Creates an exceptions that can be throw in the event that a read only filter does not allow for writes
    /// </summary>
    /// <param name="filter">The <see cref="IStorageFilter"/> that determined this </param>
    /// <returns></returns>
    protected virtual ProjectReadOnlyStorageException CreateReadOnlyFilterException(IStorageFilter filter)
      => new ProjectReadOnlyStorageException(filter);


    /// <summary>
    /// Override to perform actions when storage is set
    /// </summary>
    /// <param name="args">The args provided to the event</param>
    protected virtual void OnStorageSet(StorageSetEventArgs args)
      => StorageSet?.Invoke(this, args);

    #endregion Storage implementation
  }

  #region Library events and EventArgs


  /// <summary>
  /// Carries the libraries that were replaced.
  /// </summary>
  public class ProjectLibrariesSetEventArgs : PropertySetEventArgs<ProjectLibraries>
  {
    public ProjectLibrariesSetEventArgs(ProjectLibraries prev) : base(prev) { }
  }

  /// <summary>
  /// Carries the resources that were replaced.
  /// </summary>
  public class ProjectResourcesSetEventArgs : PropertySetEventArgs<ProjectResources>
  {
    public ProjectResourcesSetEventArgs(ProjectResources prev) : base(prev) { }
  }

  #endregion
}
