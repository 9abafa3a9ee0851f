using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Platform
{
  /// <summary>
  /// Provides methods to manage `code` in storage layouts known as <see cref="IProject"/>s.
  /// Projects are created using different <see cref="IPlatform"/> environments.
  /// </summary>
  /// <typeparam name="TCode">Project specific <see cref="ProjectCode"/>.</typeparam>
  /// <typeparam name="TSettings">Project specific <see cref="ProjectSettings"/>.</typeparam>
  public abstract class Project<TCode, TSettings>
    : Library<ProjectShelf<TCode>, ProjectPath, TCode>, IProject
      where TCode : ProjectCode
      where TSettings : ProjectSettings, new()
  {
    #region Project

    private Guid _id;

    /// <inheritdoc />
    public Guid Id
    {
      get => _id;
      protected set
      {
        _id = value;
        // Setting the id also moves Base, for example to projects/<lowercase guid>/ under
        // RhinoCode.Base, so the id and the storage folder stay in step.
        Base = new Uri(RhinoCode.Base, @"projects/" + Id.ToString().ToLower() + @"/");
      }
    }

    ProjectSettings IProject.Settings => Settings;

    /// <inheritdoc />
    public abstract TSettings Settings { get; protected set; }

    /// <inheritdoc />
    public ProjectIdentity Identity { get; protected set; } = new();

    /// <summary>
    /// The platform that created this project.
    /// </summary>
    public abstract IPlatform Platform { get; }

    /// <inheritdoc />
    public abstract TCode Add(ICode code);

    /// <inheritdoc />
    public abstract TCode Add(ProjectPath path, ICode code);

    /// <inheritdoc />
    public abstract bool Remove(ProjectPath path);
    
    /// <summary>
    /// Write the contents of a project.
    /// </summary>
    protected abstract StorageData Serialize(StorageState current);

    /// <summary>
    /// Read the contents of a project.
    /// </summary>
    protected abstract void Deserialize(StorageState data);

    #endregion

    /// <summary>
    /// Project specific build targets.
    /// </summary>
    public abstract IEnumerable<ProjectBuildTarget> BuildTargets { get; }

    /// <summary>
    /// Project specific publish targets.
    /// </summary>
    public abstract IEnumerable<ProjectPublishTarget> PublishTargets { get; }

    /// <summary>
    /// Build the project using a project specific build target.
    /// </summary>
    /// <param name="target">A project created build target.</param>
    /// <param name="progress">Build progress reporting.</param>
    public abstract void Build(ProjectBuildTarget target, IProgress<ProgressReport> progress);

    /// <summary>
    /// Publish the project using a project specific publish target.
    /// </summary>
    /// <param name="target">A project created publish target.</param>
    /// <param name="progress">Publish progress reporting.</param>
    public abstract void Publish(ProjectPublishTarget target, IProgress<ProgressReport> progress);

    /// <summary>
    /// Staged snapshots are kept apart from Storage and compared by signature.
    /// </summary>
    public StageStorage StageStorage { get; private set; } = new();

    /// <summary>
    /// Collection of associated code libraries.
    /// </summary>
    public ProjectLibraries Libraries { get; protected set; }

    /// <summary>
    /// Collection of associated resources.
    /// </summary>
    public ProjectResources Resources { get; protected set; }
    
    /// <summary>
    /// Default `de-serialization` constructor.
    /// </summary>
    [DataConstructor]
    protected Project()
    {
      Id = Guid.NewGuid();
      Libraries = new ProjectLibraries(this);
      Resources = new ProjectResources(this);
    }

    /// <summary>
    /// This constructor leaves Libraries and Resources unset.
    /// </summary>
    protected Project(Guid id)
    {
      Id = id;
    }

    protected Project(Guid id, IEnumerable<TCode> codes)
    {
      Id = id;
      // The given codes replace the set as given; OnCodeAdded is not called for them here.
      m_codes = new HashSet<TCode>(codes);
      foreach (var code in m_codes)
        code.Changed += OnCodeChanged;
    }

    #region Code

    ProjectCode IProject.Add(ICode code)
    {
      return Add(code);
    }

    ProjectCode IProject.Add(ProjectPath path, ICode code)
    {
      return Add(path, code);
    }

    bool IProject.Remove(ProjectPath path)
    {
      return Remove(path);
    }

    ProjectCode IProject.Remove(Guid id) => Remove(id);

    /// <summary>
    /// Attempts to remove the code specified by an `id`.
    /// </summary>
    /// <param name="id">The id of the code to remove.</param>
    /// <returns>The removed code, or `null` if no matching code found.</returns>
    public new TCode Remove(Guid id)
    {
      var code = Find(id);
      // The code is looked up before removal, so a missing id returns null.
      LockAndRemove(id);
      return code;
    }

    /// <inheritdoc />
    public new bool Contains(ICode code) => ContainsCode(code);

    /// <inheritdoc />
    public bool Contains(Guid id) => ContainsCode(id);

    /// <inheritdoc />
    ProjectCode IProject.Find(ICode code) => Find(code);

    /// <summary>
    /// Attempt to retrieve a <see cref="ICode"/> that matches a `code declaration`.
    /// </summary>
    /// <param name="code">A <see cref="ICode"/> to find.</param>
    /// <returns>`null` if no matching code found, otherwise <see cref="ICode"/>.</returns>
    public new TCode Find(ICode code) => FindCode(code);

    /// <inheritdoc />
    ProjectCode IProject.Find(Guid id) => Find(id);

    /// <summary>
    /// Attempt to retrieve a <see cref="ICode"/> by a codes `unique id`.
    /// </summary>
    /// <param name="id">A <see cref="ICode"/>'s `unique id`.</param>
    /// <returns>`null` if no matching code found, otherwise <see cref="ICode"/>.</returns>
    public new TCode Find(Guid id) => FindCode(id);

    #endregion

    #region Shelf

    IEnumerable<ProjectPath> IProject.Paths => Paths;
    IEnumerable<ProjectCode> IProject.Codes => Codes;
    IEnumerable<ProjectCode> IProject.this[ProjectPath path] => this[path];

    IProjectShelf IProject.Traverse()
    {
      return Traverse();
    }

    IProjectShelf IProject.Traverse(ProjectPath path)
    {
      if (path is ProjectPath p) return Traverse(p);
      throw new ArgumentTypeException(nameof(path), typeof(ProjectPath));
    }

    /// <inheritdoc />
    protected sealed override ProjectPath CreatePath(Uri uri)
    {
      return new ProjectPath(Id, uri);
    }

    /// <inheritdoc />
    protected sealed override ProjectShelf<TCode> CreateShelf(ProjectPath path,
      IEnumerable<ProjectPath> paths, IEnumerable<TCode> codes)
    {
      return new ProjectShelf<TCode>(path, paths, codes);
    }

    /// <inheritdoc />
    protected override void OnCodeAdded(TCode code)
    {
      // Code changes bubble up as library changes; OnCodeRemoved must unsubscribe again.
      code.Changed += OnCodeChanged;
    }

    /// <inheritdoc />
    protected override void OnCodeRemoved(TCode code)
    {
      code.Changed -= OnCodeChanged;
    }

    protected virtual void OnCodeChanged(Guid id)
    {
      OnLibraryChanged();
    }

    #endregion

    #region Staging

    /// <inheritdoc />
    public StageStatus StoredStageStatus
    {
      get
      {
        var state = StageStorage.Load();
        // The status is Current only if a fresh serialization gives the same signature as the
        // stored snapshot.
        return Serialize(state).Signature == state.Data.Signature
        ? StageStatus.Current
        : StageStatus.Expired;
      }
    }

    /// <inheritdoc />
    public void Stage()
    {
      StageStorage.Store(Serialize(StageStorage.LastState));
      OnStaged();
    }

    /// <inheritdoc />
    public void UnStage(StageStorage? stageStorage)
    {
      if (stageStorage == null)
        return;

      // A null storage leaves the current stage storage and the project contents unchanged.
      StageStorage = stageStorage;
      UnStage();
    }

    /// <inheritdoc />
    public void UnStage(Uri stageStorageUri)
    {
      // If no file exists at the uri, nothing happens and nothing is thrown.
      if (File.Exists(stageStorageUri.ToPath()))
        UnStage(new StageStorage(stageStorageUri));
    }

    /// <inheritdoc />
    public void UnStage()
    {
      Deserialize(StageStorage.Load());
      OnUnStaged();
    }

    protected virtual void OnStaged()
    {
    }

    protected virtual void OnUnStaged()
    {
    }
    #endregion

    #region Storage

    // storage
    // version signature
    // restore & load
    // store

    /// <inheritdoc />
    public bool HasStorage => Storage != null;

    /// <inheritdoc />
    public StorageStatus StoredStatus
    {
      get
      {
        // if not stored
        if (Storage == null)
          return StorageStatus.NotStored;
        
        // if read-only
        if (Storage.IsReadOnly)
          return StorageStatus.ReadOnly;

        var state = Storage.Load();
        // Every status check serializes the whole project once to compare signatures.
        return Serialize(state).Signature == state.Data.Signature
        ? StorageStatus.Current
        : StorageStatus.Expired;
      }
    }

    public event ProjectEventHandler<ProjectStorageSetEventArgs>? StorageSet;

    public IStorage? Storage
    {
      get => _storage;
      private set
      {
        var prev = _storage;
        _storage = value;

        // The event fires when storage goes from none to some or changes to another instance. It
        // does not fire when storage is cleared to null from nothing.
        if (prev == null && value != null ||
            prev != null && !ReferenceEquals(prev, _storage))
          OnStorageSet(new ProjectStorageSetEventArgs(prev));
      }
    }
    private IStorage? _storage;
    
    public void Load()
    {
      if (Storage == null)
        throw new StorageMissingException();
      Load(Storage);
    }
    public void Load(IStorage storage)
    {
      if (storage == null)
        throw new ArgumentNullException(nameof(storage));

      // Deserialize modifies the state of the reader.
      Deserialize(storage.Load());

      // We must only modify the local storage if everything was successful.
      Storage = storage;
    }
    public bool TryLoad()
    {
      return Storage != null && TryLoad(Storage);
    }
    public bool TryLoad(IStorage storage)
    {
      if (storage == null)
        throw new ArgumentNullException(nameof(storage));

      try
      {
        Load(storage);
        return true;
      }
      // ReSharper disable once EmptyGeneralCatchClause
      catch { }

      return false;
    }
    public void Restore(StorageState storageState)
    {
      if (storageState == null)
        throw new ArgumentNullException(nameof(storageState));

      // The storage is restored before the project is deserialized, so a deserialize failure
      // leaves the storage already restored.
      if (Storage is { } storage)
      {
        storage.Restore(storageState);
        Deserialize(storageState);
        return;
      }

      throw new StorageMissingException();

    }
    public bool TryRestore(StorageState storageState)
    {
      if (storageState == null)
        throw new ArgumentNullException(nameof(storageState));

      try
      {
        Restore(storageState);
        return true;
      }
      // ReSharper disable once EmptyGeneralCatchClause
      catch { }

      return false;
    }
    public void Store()
    {
      if (Storage != null)
      {
        Store(Storage);
        return;
      }
      throw new StorageMissingException();
    }
    public void Store(IStorage storage)
    {
      if (storage == null)
        throw new ArgumentNullException(nameof(storage));

      if (storage.IsReadOnly)
        throw new ReadOnlyStorageException();

      // Serialize does not modify the state of the writer.
      storage.Store(Serialize(storage.LastState));
      // Storage is replaced only after a successful store, so a failed store keeps the previous
      // storage.
      Storage = storage;
    }
    public bool TryStore()
    {
      return Storage != null && TryStore(Storage);
    }
    public bool TryStore(IStorage storage)
    {
      if (storage == null)
        throw new ArgumentNullException(nameof(storage));

      try
      {
        Store(storage);
        return true;
      }
      // ReSharper disable once EmptyGeneralCatchClause
      catch { }

      return false;
    }
    
    /// <inheritdoc/>
    public void Unstore()
    {
      Storage = null;
    }

    protected virtual void OnStorageSet(ProjectStorageSetEventArgs args)
    {
      StorageSet?.Invoke(this, args);
    }

    #endregion
    
    public override void Read(IReader reader)
    {
      // Reading the id resets Base before the codes are read, so paths resolve against this
      // project.
      Id = reader.ReadGuid("id");
      Identity = reader.Read<ProjectIdentity>("identity");
      Settings = reader.Read<TSettings>("settings");
      
      // read codes
      ReadCodes(reader);

      // read optional properties
      if (reader.TryRead<ProjectLibraries>("libraries", out var libs))
        Libraries = new ProjectLibraries(this, libs);

      // Optional sections keep the constructor defaults when they are absent.
      if (reader.TryRead<ProjectResources>("resources", out var resources))
        Resources = new ProjectResources(this, resources);
    }

    public override void Write(IWriter writer)
    {
      writer.WriteGuid("id", Id);
      writer.Write("identity", Identity);
      writer.Write("settings", Settings);
      
      // write codes
      WriteCodes(writer);

      // write optional properties
      if (Libraries.Any())
        writer.Write("libraries", Libraries);
      // Empty collections are not written, which matches the optional reads above.
      if (Resources.Any())
        writer.Write("resources", Resources);
    }
  }

  public class ProjectBuildException : ProjectException
  {
    public ProjectBuildException()
    {
    }

    public ProjectBuildException(string message) : base(message)
    {
    }

    public ProjectBuildException(string message, Exception inner) : base(message, inner)
    {
    }
  }

  public class ProjectException : LibraryException
  {
    public ProjectException()
    {
    }

    public ProjectException(string message) : base(message)
    {
    }

    public ProjectException(string message, Exception inner) : base(message, inner)
    {
    }
  }

  public class ProjectPublishException : ProjectException
  {
    public ProjectPublishException()
    {
    }

    public ProjectPublishException(string message) : base(message)
    {
    }

    public ProjectPublishException(string message, Exception inner) : base(message, inner)
    {
    }
  }
  
  public class ProjectStorageSetEventArgs : StorageSetEventArgs
  {
    public ProjectStorageSetEventArgs(IStorage? prev)
      : base(prev)
    {
    }
  }
}
