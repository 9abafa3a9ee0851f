using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading.Tasks;

using Rhino.Runtime.Code.Editing;
using Rhino.Runtime.Code.Registry;

namespace Rhino.Runtime.Code.Languages;

/// <summary>
/// Represents a registry of languages.
/// </summary>
public sealed class LanguageRegistry : LanguageRegistryQuery<LanguageRegistryEntries>, IRegistry<ILanguage, LanguageIdentity, LanguageSpec, LanguageRegistryQuery>
{
  public ILanguageResolver Resolver => m_entries.Resolver;

  /// <summary>
  /// Event that is emitted when a language has regsitered.
  /// </summary>
  [SuppressMessage("ReSharper", "EventNeverSubscribedTo.Global", Justification = "Hosting applications may subscribe in the future.")]
  public event ItemRegistered<LanguageRegistryEntry>? RegisteredEntry;

  /// <summary>
  /// Event that is emitted when an awaiting language has been loaded by its loader.
  /// </summary>
  [SuppressMessage("ReSharper", "EventNeverSubscribedTo.Global", Justification = "Hosting applications may subscribe in the future.")]
  public event ItemRegistered<ILanguage>? AwaitingLoaded;

  /// <summary>
  /// Initializes an instance of <see cref="LanguageRegistry"/> class.
  /// </summary>
  public LanguageRegistry()
    : base(new LanguageRegistryEntries()) { }

  public void RegisterResolver(ILanguageResolver resolver)
  {
    m_entries.RegisterResolver(resolver);
  }

  /// <summary>
  /// Register an existing and instantiated language.
  /// </summary>
  /// <param name="language">An instance of <see cref="ILanguage"/>.</param>
  public void Register(ILanguage language)
  {
    // This constructor sets no loader, so an entry for an instantiated language is never awaiting.
    var entry = new LanguageEntry(language.Id, language.Capabilities, language.Specifiers);
    m_entries.Register(entry);
    // The entry is recorded and announced before the language itself is stored. Handlers of
    // RegisteredEntry therefore run before IsLoaded turns true.
    OnEntryRegistered(entry);

    RegisterLoaded(language);
  }

  /// <summary>
  /// Register a language that will be awaiting to be loaded later.
  /// </summary>
  /// <param name="identity">The id of the language.</param>
  /// <param name="specifiers">The sequence of <see cref="ILanguageSpecifier"/> that describes how the language will be resolved when queried.</param>
  /// <param name="loader">The method to call the load the language.</param>
  public void Register(LanguageIdentity identity, IEnumerable<ILanguageSpecifier> specifiers, LoadLanguageDelegate loader)
  {
    // Without explicit capabilities the entry gets LanguageCapabilities.ExecutableTracableText,
    // and the query filters test those values until the language is loaded.
    var entry = new LanguageEntry(identity, specifiers, loader);
    // No language object exists yet, so IsLoaded stays false until a wait or load call runs this
    // loader.
    m_entries.Register(entry);
    OnEntryRegistered(entry);

    RhinoCode.Logger.Info($"Language Loader Registered: {identity}");
  }

  /// <summary>
  /// Register a language that will be awaiting to be loaded later.
  /// </summary>
  /// <param name="identity">The id of the language.</param>
  /// <param name="capabilities">The <see cref="LanguageCapabilities"/> definition.</param>
  /// <param name="specifiers">The sequence of <see cref="ILanguageSpecifier"/> that describes how the language will be resolved when queried.</param>
  /// <param name="loader">The method to call the load the language.</param>
  public void Register(LanguageIdentity identity, LanguageCapabilities capabilities, IEnumerable<ILanguageSpecifier> specifiers, LoadLanguageDelegate loader)
  {
    var entry = new LanguageEntry(identity, capabilities, specifiers, loader);
    m_entries.Register(entry);
    OnEntryRegistered(entry);

    RhinoCode.Logger.Info($"Language Loader Registered: {identity}");
  }

  /// <summary>
  /// Try register an existing and instantiated language, returning success or
  /// <c>false</c> otherwise.
  /// </summary>
  /// <param name="language">An instance of <see cref="ILanguage"/>.</param>
  /// <returns><c>true</c> if the language was registered, <c>false</c> otherwise.</returns>
  public bool TryRegister(ILanguage language)
  {
    // This catches every exception, including one from a RegisteredEntry subscriber, which
    // propagates through OnEntryRegistered.
    try
    {
      Register(language);
      return true;
    }
    catch
    {
      return false;
    }
  }

  /// <summary>
  /// Try register a language that will be awaiting to be loaded later, returning
  /// success or <c>false</c> otherwise.
  /// </summary>
  /// <param name="identity">The id of the language.</param>
  /// <param name="specifiers">The sequence of <see cref="ILanguageSpecifier"/> that describes how the language will be resolved when queried.</param>
  /// <param name="loader">The method to call the load the language.</param>
  /// <returns><c>true</c> if the language was registered, <c>false</c> otherwise.</returns>
  public bool TryRegister(LanguageIdentity identity, IEnumerable<ILanguageSpecifier> specifiers, LoadLanguageDelegate loader)
  {
    try
    {
      Register(identity, specifiers, loader);
      return true;
    }
    catch
    {
      return false;
    }
  }

  /// <summary>
  /// Try register a language that will be awaiting to be loaded later, returning
  /// success or <c>false</c> otherwise.
  /// </summary>
  /// <param name="identity">The id of the language.</param>
  /// <param name="capabilities">The <see cref="LanguageCapabilities"/> definition.</param>
  /// <param name="specifiers">The sequence of <see cref="ILanguageSpecifier"/> that describes how the language will be resolved when queried.</param>
  /// <param name="loader">The method to call the load the language.</param>
  /// <returns><c>true</c> if the language was registered, <c>false</c> otherwise.</returns>
  public bool TryRegister(LanguageIdentity identity, LanguageCapabilities capabilities, IEnumerable<ILanguageSpecifier> specifiers, LoadLanguageDelegate loader)
  {
    try
    {
      Register(identity, capabilities, specifiers, loader);
      return true;
    }
    catch
    {
      return false;
    }
  }

  private void OnEntryRegistered(LanguageRegistryEntry item)
  {
    RegisteredEntry?.Invoke(item);
  }

  private void RegisterLoaded(ILanguage language)
  {
    // Do not replace existing languages, that is, the first language registered with
    // a certain identity wins.
    if (m_registry.TryGetValue(language.Id, out var existing))
    {
      // A second language with an id that is already taken is ignored when it has the same runtime
      // type as the first one, and only a different type throws. Either way the instance stored
      // first is kept, and OnRegistered runs only for a new id.
      if (language.GetType() != existing.GetType())
        throw new AlreadyRegisteredException($"Language with id {language.Id} is already registered");
    }
    else
    {
      // The language is stored before OnRegistered so that handlers querying the registry already
      // find it.
      m_registry[language.Id] = language;
      RhinoCode.Logger.Info($"Language Registered: {language.Id}");

      OnRegistered(language);
    }
  }

  private bool TryRegisterLoaded(ILanguage language)
  {
    try
    {
      RegisterLoaded(language);
      return true;
    }
    catch
    {
      return false;
    }
  }

  #region Query Registry

  /// <summary>
  /// Query all registered languages.
  /// </summary>
  /// <returns>An instance of <see cref="LanguageRegistryEntryQuery"/>.</returns>
  public LanguageRegistryEntryQuery QueryRegistered()
  {
    // This returns the live entry collection itself, not a snapshot. It includes both loaded and
    // still-awaiting entries.
    return m_entries;
  }

  /// <summary>
  /// Query only registered languages with <see cref="EditorKind.Text"/> editor.
  /// </summary>
  /// <returns>An instance of <see cref="LanguageRegistryEntryQuery"/>.</returns>
  public LanguageRegistryEntryQuery QueryRegisteredWithTextEditor()
  {
    // The filter works on entry capabilities, so it also matches languages whose loaders have not
    // run yet.
    return m_entries.WherePasses((LanguageRegistryEntry e) => e.Capabilities.EditorKind == EditorKind.Text);
  }

  /// <summary>
  /// Query only registered language that is executable and with <see cref="EditorKind.Text"/> editor.
  /// </summary>
  /// <returns>An instance of <see cref="LanguageRegistryEntryQuery"/>.</returns>
  public LanguageRegistryEntryQuery QueryRegisteredExecutableWithTextEditor()
  {
    return m_entries.WherePasses((LanguageRegistryEntry e) => e.Capabilities.CanExecute && e.Capabilities.EditorKind == EditorKind.Text);
  }

  /// <summary>
  /// Query only registered language that is executable and with any editor.
  /// </summary>
  /// <returns>An instance of <see cref="LanguageRegistryEntryQuery"/>.</returns>
  public LanguageRegistryEntryQuery QueryRegisteredExecutableWithAnyEditor()
  {
    return m_entries.WherePasses((LanguageRegistryEntry e) => e.Capabilities.CanExecute);
  }

  /// <summary>
  /// Queries if the language with the given identity has been loaded and registered.
  /// </summary>
  /// <param name="identity">The language to query.</param>
  /// <returns>Returns <c>true</c> if the language is loaded, otherwise, <c>false</c>.</returns>
  public bool IsLoaded(LanguageIdentity identity) => m_registry.TryGetValue(identity, out _);

  #endregion

  #region Invokers

  /// <summary>
  /// Runs any loaders to its completion, resulting in all loader to load the
  /// languages and register them with the registry.
  /// </summary>
  /// <remarks>
  /// This method is intended to be call from non UI applications if possible!
  /// </remarks>
  /// <returns>
  /// Returns a collection of <see cref="LanguageSpec"/> identities of the languages that were loaded and registered.
  /// </returns>
  public IEnumerable<LanguageSpec> WaitLoadComplete() => InvokeLoaders();

  /// <summary>
  /// Runs any loaders to its completion, resulting in all loaders to load the
  /// languages and register them with the registry.
  /// </summary>
  /// <remarks>
  /// This method is intended to be call from non UI applications if possible!
  /// </remarks>
  /// <param name="spec">The specification identity of the language(s) to load.</param>
  /// <returns>
  /// Returns a collection of <see cref="LanguageSpec"/> identities of the languages that were loaded and registered.
  /// </returns>
  public IEnumerable<LanguageSpec> WaitLoadComplete(LanguageSpec spec) => InvokeLoaders(spec);

  /// <summary>
  /// Runs any loaders to its completion, resulting in all loader to load the
  /// languages and register them with the registry.
  /// </summary>
  /// <remarks>
  /// This method is intended to be call from non UI applications if possible!
  /// </remarks>
  /// <param name="reporter">Progress reporter to report any progress while loading.</param>
  /// <returns>
  /// Returns a collection of <see cref="LanguageSpec"/> identities of the languages that were loaded and registered.
  /// </returns>
  public IEnumerable<LanguageSpec> WaitLoadComplete(ILanguageLoadProgressReporter reporter) => InvokeLoaders(reporter);

  /// <summary>
  /// Runs any loaders to its completion, resulting in all loaders to load the
  /// languages and register them with the registry.
  /// </summary>
  /// <remarks>
  /// This method is intended to be call from non UI applications if possible.
  /// </remarks>
  /// <param name="spec">The specification identity of the language(s) to load.</param>
  /// <param name="reporter">Progress reporter to report any progress while loading.</param>
  /// <returns>
  /// Returns a collection of <see cref="LanguageSpec"/> identities of the languages that were loaded and registered.
  /// </returns>
  public IEnumerable<LanguageSpec> WaitLoadComplete(LanguageSpec spec, ILanguageLoadProgressReporter reporter) => InvokeLoaders(spec, reporter);

  /// <summary>
  /// Runs any loaders to its completion, resulting in all loaders to load the
  /// languages and register them with the registry.
  /// </summary>
  /// <remarks>
  /// This method is intended to be call from non UI applications if possible.
  /// </remarks>
  /// <param name="specs">The specification identity of the language(s) to load.</param>
  /// <returns>
  /// Returns a collection of <see cref="LanguageSpec"/> identities of the languages that were loaded and registered.
  /// </returns>
  public IEnumerable<LanguageSpec> WaitLoadComplete(IEnumerable<LanguageSpec> specs) => InvokeLoaders(specs);

  /// <summary>
  /// Runs any loaders to its completion, resulting in all loaders to load the
  /// languages and register them with the registry.
  /// </summary>
  /// <remarks>
  /// This method is intended to be call from non UI applications if possible.
  /// </remarks>
  /// <param name="specs">The specification identity of the language(s) to load.</param>
  /// <param name="reporter">Progress reporter to report any progress while loading.</param>
  /// <returns>
  /// Returns a collection of <see cref="LanguageSpec"/> identities of the languages that were loaded and registered.
  /// </returns>
  public IEnumerable<LanguageSpec> WaitLoadComplete(IEnumerable<LanguageSpec> specs, ILanguageLoadProgressReporter reporter) => InvokeLoaders(specs, reporter);

  #region Internals

  private LanguageSpec[] InvokeLoaders(ILanguageLoadProgressReporter? reporter = null)
  {
    var entryQuery = m_entries.QueryAwaiting();
    // Only entries created by this class carry a loader. ToHashSet drops repeated entries by the
    // element type's default equality before the array is sized for progress.
    var languages = entryQuery.OfType<LanguageEntry>().ToHashSet().ToArray();
    return InvokeLoaders(languages, reporter);
  }

  private LanguageSpec[] InvokeLoaders(LanguageSpec spec, ILanguageLoadProgressReporter? reporter = null)
  {
    var entryQuery = m_entries.QueryAwaiting(spec);
    var languages = entryQuery.OfType<LanguageEntry>().ToHashSet().ToArray();
    return InvokeLoaders(languages, reporter);
  }

  private LanguageSpec[] InvokeLoaders(IEnumerable<LanguageSpec> specs, ILanguageLoadProgressReporter? reporter = null)
  {
    // An entry matched by more than one spec is loaded only once because of the ToHashSet that
    // follows.
    var languages = specs
      .SelectMany(spec => m_entries.QueryAwaiting(spec))
      .OfType<LanguageEntry>().ToHashSet().ToArray();

    return InvokeLoaders(languages, reporter);
  }

  private LanguageSpec[] InvokeLoaders(LanguageEntry[] awaitings, ILanguageLoadProgressReporter? reporter = null)
  {
    // With nothing awaiting, the reporter gets no Begin or End call at all.
    if (awaitings.Length == 0)
      return Array.Empty<LanguageSpec>();

    var loaded = new HashSet<LanguageSpec>();

    TryLoadProgressBegin(reporter);

    // Start at 1 to indicate greater then 0% complete
    var stepNumber = 1;
    // We add 1 to the denominator so we never reach 100%.
    var stepCount = awaitings.Length + 1f;

    foreach (var awaiting in awaitings)
    {
      // Report progress on that we're about to start loading this awaiting language.
      var progressFraction = stepNumber / stepCount;
      TryLoadProgress(reporter, LanguageLoadProgressReport.ReportProgress(awaiting.Id, progressFraction));

      // A false result leaves the entry unmarked, so it stays awaiting and its loader runs again
      // on the next load call. This covers a thrown loader, a null result and a throwing
      // AwaitingLoaded subscriber.
      if (TryInvokeLoader(awaiting, out var language))
      {
        // Mark awaiting as loaded.
        awaiting.MarkLoaded();

        // TryInvokeLoader returns true only for a non-null language.
        if (TryRegisterLoaded(language!))
        {
          loaded.Add(awaiting.Id);
          TryLoadProgress(reporter, LanguageLoadProgressReport.ReportLoadedAndRegistered(awaiting.Id));
        }
        else
        {
          // Failed to register for some reason, we don't do anything specific here.
          TryLoadProgress(reporter, LanguageLoadProgressReport.ReportLoadAndRegisterErrored(awaiting.Id));
        }
      }
      else
      {
        // Failed to load for some reason, we don't do anything specific here.
        TryLoadProgress(reporter, LanguageLoadProgressReport.ReportLoadErrored(awaiting.Id));
      }

      stepNumber++;
    }

    TryLoadProgressEnd(reporter);

    // The result holds the ids of languages that both loaded and registered. Failed ones are
    // reported to the reporter only.
    return loaded.ToArray();
  }

  private bool TryInvokeLoader(LanguageEntry awaiting, out ILanguage? language)
  {
    language = null;
    try
    {
      // Loader is non-null here because every entry that comes from the awaiting query still has
      // HasLoader set, and only MarkLoaded clears both.
      language = awaiting.Loader!(awaiting.Id);
      // This fires before the null check, so subscribers can receive null. An exception thrown by
      // a subscriber is caught below and counts as a failed load.
      AwaitingLoaded?.Invoke(language);
      return language != null;
    }
    catch (AlreadyRegisteredException e)
    {
      // This exception is logged by its message only, while any other exception is logged in full.
      RhinoCode.Logger.Error(e.Message);
      return false;
    }
    catch (Exception e)
    {
      RhinoCode.Logger.Error($"Error invoking loader {awaiting.Id} | {e}");
      return false;
    }
  }

  private static void TryLoadProgressBegin(ILanguageLoadProgressReporter? reporter)
  {
    // Reporter exceptions are swallowed so that a faulty reporter cannot abort the loading loop or
    // skip later loaders.
    try { reporter?.LoadProgressBegin(); }
    catch
    {
      /* don't care about exceptions in the reporter. */
    }
  }

  private static void TryLoadProgressEnd(ILanguageLoadProgressReporter? reporter)
  {
    try { reporter?.LoadProgressEnd(); }
    catch
    {
      /* don't care about exceptions in the reporter. */
    }
  }

  private static void TryLoadProgress(ILanguageLoadProgressReporter? reporter, LanguageLoadProgressReport report)
  {
    try { reporter?.LoadProgressChanged(report); }
    catch
    {
      /* don't care about exceptions in the reporter. */
    }
  }

  #endregion

  #endregion

  #region Wait Status Complete

  /// <summary>
  /// Runs any loaders then waits for any awaiting languages to complete status. This is typically when a language has an
  /// installation or down pending/progressive status; usually when the<see cref="ILanguageStatus.IsComplete"/> flag is not
  /// set.
  /// </summary>
  /// <remarks>
  /// This method is intended to be call from non UI applications if possible!
  /// </remarks>
  public void WaitStatusComplete()
  {
    // Loaders run first so the languages they produce are already in the registry when
    // GetAwaitings looks for incomplete statuses. Reversing these two steps would skip waiting on
    // freshly loaded languages.
    _ = InvokeLoaders(LanguageSpec.Any);

    var awaitings = GetAwaitings().ToHashSet().ToArray();
    WaitStatusCompleteLanguage(awaitings);
  }

  /// <summary>
  /// Runs any loaders then waits for any awaiting languages to complete status. This is typically when a language has an
  /// installation or down pending/progressive status; usually when the<see cref="ILanguageStatus.IsComplete"/> flag is not
  /// set. The <see cref="ILanguageQueryResponder"/> is used to ask the user (or use default behavior) to respond to a
  /// status query.
  /// </summary>
  /// <remarks>
  /// This method is intended to be call from non UI applications if possible!
  /// </remarks>
  /// <param name="responder">The instance of a <see cref="ILanguageQueryResponder"/> responder to query the user for a
  /// response. For example,
  /// Ask the user to accept an EULA.</param>
  public void WaitStatusComplete(ILanguageQueryResponder responder)
  {
    // The null check comes before any loader runs, so a null responder throws without side
    // effects.
    AssertResponder(responder);

    _ = InvokeLoaders(LanguageSpec.Any);

    var awaitings = GetAwaitings().ToHashSet().ToArray();
    WaitStatusCompleteLanguage(awaitings, responder);
  }

  /// <summary>
  /// Runs any loaders then waits for any awaiting languages with the given specification to complete status.
  /// This is typically when a language has an
  /// installation or down pending/progressive status; usually when the<see cref="ILanguageStatus.IsComplete"/> flag is not
  /// set.
  /// </summary>
  /// <remarks>
  /// This method is intended to be call from non UI applications if possible!
  /// </remarks>
  /// <param name="spec">The <see cref="LanguageSpec"/> of the language to check the status for.</param>
  public void WaitStatusComplete(LanguageSpec spec)
  {
    _ = InvokeLoaders(spec);

    var awaitings = GetAwaitings().WherePasses(spec).ToHashSet().ToArray();
    WaitStatusCompleteLanguage(awaitings);
  }

  /// <summary>
  /// Runs any loaders then waits for any awaiting languages with the given specification to complete status.
  /// This is typically when a language has an installation or down pending/progressive
  /// status; usually when the<see cref="ILanguageStatus.IsComplete"/> flag is not set. The
  /// <see cref="ILanguageQueryResponder"/> is used to ask the user (or use default behavior) to respond to
  /// a progress status query.
  /// </summary>
  /// <remarks>
  /// This method is intended to be called from non UI applications if possible!
  /// </remarks>
  /// <param name="spec">The <see cref="LanguageSpec"/> of the language to check the status for.</param>
  /// <param name="responder">The instance of a <see cref="ILanguageQueryResponder"/> responder to query the user for a
  /// response. For example,
  /// Ask the user to accept an EULA.</param>
  /// <exception cref="ArgumentNullException"></exception>
  public void WaitStatusComplete(LanguageSpec spec, ILanguageQueryResponder responder)
  {
    // The null check comes before any loader runs, so a null responder throws without side
    // effects.
    AssertResponder(responder);

    // The responder is also handed to the loaders as their progress reporter.
    _ = InvokeLoaders(spec, responder);

    var awaitings = GetAwaitings().WherePasses(spec).ToHashSet().ToArray();
    WaitStatusCompleteLanguage(awaitings, responder);
  }

  /// <summary>
  /// Runs any loaders then waits for any awaiting languages with the given specifications to complete status.
  /// This is typically when a language has an installation or down pending/progressive
  /// status; usually when the<see cref="ILanguageStatus.IsComplete"/> flag is not set.
  /// </summary>
  /// <remarks>
  /// This method is intended to be call from non UI applications if possible!
  /// </remarks>
  /// <param name="specs">A collection of <see cref="LanguageSpec"/> of the languages to check the status for.</param>
  public void WaitStatusComplete(IEnumerable<LanguageSpec> specs)
  {
    _ = InvokeLoaders(specs);

    // specs is enumerated here a second time, after InvokeLoaders has already walked it. It must
    // therefore yield the same items on a second pass. ToHashSet keeps a language that matches
    // several specs from being waited on more than once.
    var awaitings = specs.SelectMany(spec => GetAwaitings().WherePasses(spec)).ToHashSet().ToArray();

    WaitStatusCompleteLanguage(awaitings);
  }

  /// <summary>
  /// Runs any loaders then waits for any awaiting languages with the given specifications to complete status.
  /// This is typically when a language has an installation or down pending/progressive
  /// status; usually when the<see cref="ILanguageStatus.IsComplete"/> flag is not set. The
  /// <see cref="ILanguageQueryResponder"/> is used to ask the user (or use default behavior) to respond to
  /// a status query.
  /// </summary>
  /// <remarks>
  /// This method is intended to be call from non UI applications if possible!
  /// </remarks>
  /// <param name="specs">A collection of <see cref="LanguageSpec"/> of the languages to check the status for.</param>
  /// <param name="responder">The instance of a <see cref="ILanguageQueryResponder"/> responder to query the user for a
  /// response. For example,
  /// Ask the user to accept an EULA.</param>
  /// <exception cref="ArgumentNullException"></exception>
  public void WaitStatusComplete(IEnumerable<LanguageSpec> specs, ILanguageQueryResponder responder)
  {
    AssertResponder(responder);

    _ = InvokeLoaders(specs, responder);

    var awaitings = specs.SelectMany(spec => GetAwaitings().WherePasses(spec)).ToHashSet().ToArray();

    WaitStatusCompleteLanguage(awaitings, responder);
  }

  /// <summary>
  /// Waits for the given language to complete status if it is awaiting. This is typically when a language has an
  /// installation or down pending/progressive status; usually when the<see cref="ILanguageStatus.IsComplete"/> flag is not
  /// set.
  /// </summary>
  /// <remarks>
  /// If the language passed is not awaiting to load any progress, then this method will
  /// return without doing anything.
  /// This method is intended to be call from non UI applications if possible!
  /// </remarks>
  /// <param name="language">The specific language to wait for status completed.</param>
  public void WaitStatusComplete(ILanguage language)
  {
    WaitStatusCompleteLanguage(language);
  }

  /// <summary>
  /// Waits for the given language to complete status if it is awaiting. This is typically when a language has an
  /// installation or down pending/progressive status; usually when the<see cref="ILanguageStatus.IsComplete"/> flag is not
  /// set.
  /// The
  /// <see cref="ILanguageQueryResponder"/> is used to ask the user (or use default behavior) to respond to
  /// a status query.
  /// </summary>
  /// <remarks>
  /// If the language passed is not awaiting to load any progress, then this method will
  /// return without doing anything.
  /// This method is intended to be call from non UI applications if possible!
  /// </remarks>
  /// <param name="language">The specific language to wait for status completed.</param>
  /// <param name="responder">The instance of a <see cref="ILanguageQueryResponder"/> responder to query the user for a
  /// response. For example,
  /// Ask the user to accept an EULA.</param>
  public void WaitStatusComplete(ILanguage language, ILanguageQueryResponder responder)
  {
    AssertResponder(responder);

    WaitStatusCompleteLanguage(language, responder);
  }

  #region Internals

  /// <summary>
  /// The languages are waited on one at a time in array order, and each one may block while it
  /// installs.
  /// </summary>
  private void WaitStatusCompleteLanguage(ILanguage[] awaitings, ILanguageQueryResponder? responder = null)
  {
    foreach (var awaiting in awaitings)
      WaitStatusCompleteLanguage(awaiting, responder);
  }

  private void WaitStatusCompleteLanguage(ILanguage awaiting, ILanguageQueryResponder? responder = null)
  {
    // A language that is already complete returns at once without subscribing or prompting.
    if (awaiting.Status.IsComplete) return;

    // Responder exceptions are logged and swallowed so that a failing responder cannot break the
    // language's status notifications.
    void statusChanged(ILanguage changedLanguage, ProgressChangedEventArgs changeArgs)
    {
      try { responder?.StatusChanged(changedLanguage, changeArgs); }
      catch (Exception e)
      {
        RhinoCode.Logger.Error($"Error calling language status handler | {e}");
      }
    }

    // Watch for any status changes.
    awaiting.Status.StatusChanged += statusChanged;

    // Check if the llanguage has any UI prompts, and have the responder to this request.
    var progress = awaiting.Status.Progress;
    if (progress is IProgressQuery query)
    {
      if (responder != null)
      {
        var choice = responder.QueryChoice(query);
        // A missing choice or one without HasChoice falls back to the plain Continue, just as when
        // no responder is given.
        if (choice != null && choice.HasChoice)
          query.Continue(choice);
        else
          query.Continue();
      }
      else
        query.Continue();
    }

    // NOTE: This blocks until the language is ready, first time it may take
    // time to download and install the language.
    awaiting.Status.WaitReady();

    // Removal works because both conversions of the local function produce delegates with the same
    // target and method.
    awaiting.Status.StatusChanged -= statusChanged;
  }

  private static void AssertResponder(ILanguageQueryResponder responder)
  {
    if (responder == null)
      throw new ArgumentNullException(nameof(responder));
  }

  #endregion

  #endregion

  #region Complete Status Async

  /// <summary>
  /// Runs any loaders then Asynchronously wait for any awaiting languages to complete status.
  /// This is typically when a language has an
  /// installation or down pending/progressive status; usually when the<see cref="ILanguageStatus.IsComplete"/> flag is not
  /// set.
  /// </summary>
  public Task WaitStatusCompleteAsync()
  {
    _ = InvokeLoaders(LanguageSpec.Any);

    var awaitings = GetAwaitings().ToHashSet().ToArray();
    return WaitStatusCompleteLanguageAsync(awaitings);
  }

  /// <summary>
  /// Runs any loaders, then Asynchronously waits for any awaiting languages to complete status.
  /// This is typically when a language has an installation or down pending/progressive status; usually when the
  /// <see cref="ILanguageStatus.IsComplete"/> flag is not
  /// set. The <see cref="ILanguageQueryResponderAsync"/> is used to ask the user (or use default behavior) to respond to
  /// a status query.
  /// </summary>
  /// <param name="responder">The instance of a <see cref="ILanguageQueryResponderAsync"/> responder to query the user for a
  /// response. For example, Ask the user to accept an EULA.</param>
  public Task WaitStatusCompleteAsync(ILanguageQueryResponderAsync responder)
  {
    AssertAsyncResponder(responder);

    // The responder is also handed to the loaders as their progress reporter. The loaders run
    // synchronously before the returned task exists.
    _ = InvokeLoaders(LanguageSpec.Any, responder);

    var awaitings = GetAwaitings().ToHashSet().ToArray();
    return WaitStatusCompleteLanguageAsync(awaitings, responder);
  }

  /// <summary>
  /// Runs any loaders then Asynchronously waits for any awaiting languages that have the given
  /// specification to complete status. This is typically when a language has an installation or down pending/progressive
  /// status; usually when the<see cref="ILanguageStatus.IsComplete"/> flag is not set.
  /// </summary>
  /// <param name="spec">The <see cref="LanguageSpec"/> of the language to check the status for.</param>
  public Task WaitStatusCompleteAsync(LanguageSpec spec)
  {
    _ = InvokeLoaders(spec);

    var awaitings = GetAwaitings().WherePasses(spec).ToHashSet().ToArray();
    return WaitStatusCompleteLanguageAsync(awaitings);
  }


  /// <summary>
  /// Runs any loaders, then Asynchronously waits for any awaiting languages that have the given
  /// specification to complete status. This is typically when a language has an installation or down pending/progressive
  /// status; usually when the<see cref="ILanguageStatus.IsComplete"/> flag is not set. The
  /// <see cref="ILanguageQueryResponderAsync"/> is used to ask the user (or use default behavior) to respond to
  /// a status query.
  /// </summary>
  /// <param name="spec">The <see cref="LanguageSpec"/> of the language to check the status for.</param>
  /// <param name="responder">The instance of a <see cref="ILanguageQueryResponderAsync"/> responder to query the user for a
  /// response. For example, Ask the user to accept an EULA.</param>
  /// <exception cref="ArgumentNullException"></exception>
  public Task WaitStatusCompleteAsync(LanguageSpec spec, ILanguageQueryResponderAsync responder)
  {
    AssertAsyncResponder(responder);

    _ = InvokeLoaders(spec, responder);

    var awaitings = GetAwaitings().WherePasses(spec).ToHashSet().ToArray();
    return WaitStatusCompleteLanguageAsync(awaitings, responder);
  }

  /// <summary>
  /// Runs any loaders then Asynchronously waits for any awaiting languages that have any of the given specifications to
  /// complete status. This is typically when a language has an installation or down pending/progressive
  /// status; usually when the<see cref="ILanguageStatus.IsComplete"/> flag is not set.
  /// </summary>
  /// <param name="specs">A collection of <see cref="LanguageSpec"/> of the languages to check the status for.</param>
  public Task WaitStatusCompleteAsync(IEnumerable<LanguageSpec> specs)
  {
    _ = InvokeLoaders(specs);

    var awaitings = specs.SelectMany(spec => GetAwaitings().WherePasses(spec)).ToHashSet().ToArray();

    return WaitStatusCompleteLanguageAsync(awaitings);
  }

  /// <summary>
  /// Runs any loaders then Asynchronously waits for any awaiting languages that have any of the given specifications to
  /// complete status. This is typically when a language has an installation or down pending/progressive
  /// status; usually when the<see cref="ILanguageStatus.IsComplete"/> flag is not set. The
  /// <see cref="ILanguageQueryResponderAsync"/> is used to ask the user (or use default behavior) to respond to
  /// a status query.
  /// </summary>
  /// <param name="specs">A collection of <see cref="LanguageSpec"/> of the languages to check the status for.</param>
  /// <param name="responder">The instance of a <see cref="ILanguageQueryResponderAsync"/> responder to query the user for a
  /// response. For example, Ask the user to accept an EULA.</param>
  /// <exception cref="ArgumentNullException"></exception>
  public Task WaitStatusCompleteAsync(IEnumerable<LanguageSpec> specs, ILanguageQueryResponderAsync responder)
  {
    AssertAsyncResponder(responder);

    _ = InvokeLoaders(specs, responder);

    var awaitings = specs.SelectMany(spec => GetAwaitings().WherePasses(spec)).ToHashSet().ToArray();

    return WaitStatusCompleteLanguageAsync(awaitings, responder);
  }

  /// <summary>
  /// Waits asynchronously for the given language to complete status if it is awaiting. This is typically when a language
  /// has an installation or down pending/progressive status; usually when the
  /// <see cref="ILanguageStatus.IsComplete"/> flag is not set.
  /// </summary>
  /// <remarks>
  /// If the language passed is not awaiting to load any progress, then this method will
  /// return without doing anything.
  /// </remarks>
  /// <param name="language">The specific language to wait for status completed.</param>
  public Task WaitStatusCompleteAsync(ILanguage language)
  {
    return WaitStatusCompleteLanguageAsync(language);
  }

  /// <summary>
  /// Waits asynchronously for the given language to complete status if it is awaiting. This is typically when a language
  /// has an installation or down pending/progressive status; usually when the
  /// <see cref="ILanguageStatus.IsComplete"/> flag is not set. The
  /// <see cref="ILanguageQueryResponderAsync"/> is used to ask the user (or use default behavior) to respond to
  /// a status query.
  /// </summary>
  /// <param name="language">The specific language to wait for status completed.</param>
  /// <param name="responder">The instance of a <see cref="ILanguageQueryResponderAsync"/> responder to query the user for a
  /// response. For example, Ask the user to accept an EULA.</param>
  /// <exception cref="ArgumentNullException"></exception>
  public Task WaitStatusCompleteAsync(ILanguage language, ILanguageQueryResponderAsync responder)
  {
    AssertAsyncResponder(responder);

    return WaitStatusCompleteLanguageAsync(language, responder);
  }

  #region Internals

  private Task WaitStatusCompleteLanguageAsync(ILanguage[] awaitings, ILanguageQueryResponderAsync? responder = null)
  {
    var tasks = new List<Task>();
    foreach (var awaiting in awaitings)
    {
      var task = WaitStatusCompleteLanguageAsync(awaiting, responder);
      tasks.Add(task);
    }
    // All languages are waited on concurrently, while the synchronous overloads wait on them one
    // after another. Each task runs on the caller up to its first await. WhenAll completes when
    // every task has finished and faults if any of them faulted. An empty array gives an already
    // completed task.
    return Task.WhenAll(tasks);
  }

  private async Task WaitStatusCompleteLanguageAsync(ILanguage awaiting, ILanguageQueryResponderAsync? responder = null)
  {
    // A language that is already complete returns at once without subscribing or prompting.
    if (awaiting.Status.IsComplete) return;

    void statusChanged(ILanguage changedLanguage, ProgressChangedEventArgs changeArgs)
    {
      try { responder?.StatusChanged(changedLanguage, changeArgs); }
      catch (Exception exception)
      {
        RhinoCode.Logger.Error($"Error calling language status handler | {exception}");
      }
    }

    // Watch for any status changes.
    awaiting.Status.StatusChanged += statusChanged;

    // Check if the llanguage has any UI prompts, and have the responder to this request.
    var progress = awaiting.Status.Progress;
    if (progress is IProgressQuery query)
    {
      if (responder != null)
      {
        var choice = await responder.QueryChoiceAsync(query);
        if (choice != null && choice.HasChoice)
          await Task.Run(() => query.Continue(choice));
        else
          await Task.Run(query.Continue);
      }
      else
        await Task.Run(query.Continue);
    }

    // NOTE: This blocks until the language is ready, first time it may take
    // time to download and install the language.
    await awaiting.Status.WaitReadyAsync();

    awaiting.Status.StatusChanged -= statusChanged;
  }

  /// <summary>
  /// This is a different sense of awaiting from the entry query. It selects loaded languages whose
  /// status is not complete yet, not entries that still hold a loader.
  /// </summary>
  private LanguageRegistryQuery GetAwaitings()
  {
    return WherePasses(l => !l.Status.IsComplete);
  }

  private static void AssertAsyncResponder(ILanguageQueryResponderAsync responder)
  {
    if (responder == null)
      throw new ArgumentNullException(nameof(responder));
  }

  #endregion

  #endregion

  /// <summary>
  /// Represents a language entry in the <see cref="LanguageRegistry" />.
  /// </summary>
  private sealed class LanguageEntry : LanguageRegistryEntry
  {
    public LoadLanguageDelegate? Loader { get; private set; }
    public bool HasLoader { get; private set; }

    /// <summary>
    /// An entry is awaiting exactly while it holds a loader. Entries built without a loader never
    /// are, and MarkLoaded ends the state for the others.
    /// </summary>
    public override bool IsAwaiting => HasLoader;

    /// <summary>
    /// Initializes an instance of <see cref="LanguageEntry"/>.
    /// </summary>
    /// <param name="identity">The id of the language.</param>
    /// <param name="specifiers">The sequence of <see cref="ILanguageSpecifier"/> that describes how the language will be resolved when queried.</param>
    public LanguageEntry(LanguageIdentity identity, IEnumerable<ILanguageSpecifier> specifiers)
      : base(identity, LanguageCapabilities.ExecutableTracableText, specifiers)
    { }

    /// <summary>
    /// Initializes an instance of <see cref="LanguageEntry"/>.
    /// </summary>
    /// <param name="identity">The id of the language.</param>
    /// <param name="capabilities">The <see cref="LanguageCapabilities"/> definition.</param>
    /// <param name="specifiers">The sequence of <see cref="ILanguageSpecifier"/> that describes how the language will be resolved when queried.</param>
    public LanguageEntry(LanguageIdentity identity, LanguageCapabilities capabilities, IEnumerable<ILanguageSpecifier> specifiers)
      : base(identity, capabilities, specifiers)
    { }

    /// <summary>
    /// Initializes an instance of <see cref="LanguageEntry"/>.
    /// </summary>
    /// <param name="identity">The id of the language.</param>
    /// <param name="specifiers">The sequence of <see cref="ILanguageSpecifier"/> that describes how the language will be resolved when queried.</param>
    /// <param name="loader">The method to call the load the language.</param>
    public LanguageEntry(LanguageIdentity identity, IEnumerable<ILanguageSpecifier> specifiers, LoadLanguageDelegate loader)
      : base(identity, LanguageCapabilities.ExecutableTracableText, specifiers)
    {
      Loader = loader;
      HasLoader = true;
    }

    /// <summary>
    /// Initializes an instance of <see cref="LanguageEntry"/>.
    /// </summary>
    /// <param name="identity">The id of the language.</param>
    /// <param name="capabilities">The <see cref="LanguageCapabilities"/> definition.</param>
    /// <param name="specifiers">The sequence of <see cref="ILanguageSpecifier"/> that describes how the language will be resolved when queried.</param>
    /// <param name="loader">The method to call the load the language.</param>
    public LanguageEntry(LanguageIdentity identity, LanguageCapabilities capabilities, IEnumerable<ILanguageSpecifier> specifiers, LoadLanguageDelegate loader)
      : base(identity, capabilities, specifiers)
    {
      Loader = loader;
      HasLoader = true;
    }

    /// <summary>
    /// Clearing the loader takes the entry out of every awaiting query and releases the delegate.
    /// </summary>
    public void MarkLoaded()
    {
      Loader = null;
      HasLoader = false;
    }

    /// <summary>
    /// Two entries count as equal when their loader delegates are equal, which means the same
    /// target and method.
    /// </summary>
    public bool Equals(LanguageEntry? other)
    {
      if (other == null)
        return false;
      return Loader!.Equals(other.Loader);
    }
  }
}
