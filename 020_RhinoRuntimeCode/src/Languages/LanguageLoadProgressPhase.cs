namespace Rhino.Runtime.Code.Languages
{
    /// <summary>
    /// The enum that provides information on the current phase of
    /// loading a languages.
    /// </summary>
    public enum LanguageLoadProgressPhase
    {
        /// <summary>
        /// Meaning that no progress for that language yet.
        /// </summary>
        AwaitingLoad,
        /// <summary>
        /// Meaning that the language is being loaded.
        /// </summary>
        Loading,
        /// <summary>
        /// Meaning that the language is loaded and registered.
        /// </summary>
        LoadedAndRegistered,
        /// <summary>
        /// Meaning that the language is loaded and failed registration.
        /// </summary>
        LoadedAndRegisterErrored,
        /// <summary>
        /// Meaning that the language is not loaded.
        /// </summary>
        LoadErrored,
    }
}
