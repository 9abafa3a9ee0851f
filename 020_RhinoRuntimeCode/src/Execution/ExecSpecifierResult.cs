/*
 * Records which execution settings a code specifier found (target .NET framework, platform,
 * environment id, search paths, async mode and context options) by pairing each value with a
 * has-flag. Each setting is read either through a Try method that returns the flag, or through an
 * OrDefault method that substitutes the caller's default when the flag is false. This way a
 * missing setting is not confused with a stored null or false.
 */
using System.Linq;
using Rhino.Runtime.Code.Platform;
using Rhino.Runtime.Code.Text;

namespace Rhino.Runtime.Code.Execution
{
    public sealed class ExecSpecifierResult : CodeSpecifierResult
    {
        /// <summary>
        /// Result for code with no specifiers. It is built by the private constructor, so every
        /// has-flag is false and every getter reports absence.
        /// </summary>
        public static ExecSpecifierResult NotSpecified { get; } = new();

        private readonly bool _hasNetFramework;
        private readonly TargetFramework _netFramework;
        private readonly bool _hasPlatform;
        private readonly PlatformSpec _platformSpec;
        private readonly bool _hasEnvironId;
        private readonly string _environId= string.Empty;
        private readonly bool _hasSearchPaths;
        private readonly string[] _searchPaths;
        private readonly bool _hasAsync;
        private readonly bool _isAsync;
        private readonly bool _hasContextOptions;
        private readonly ReadOnlyContextOptions _contextOptions;

        /// <summary>
        /// Passes false to the base, marking this result as specifying nothing.
        /// </summary>
        private ExecSpecifierResult() : base(false) { }

        /// <summary>
        /// The flag given to the base is set only by platform, async or context options. A result
        /// carrying only a framework, environment id or search paths still passes false there,
        /// though its Try getters return those values.
        /// </summary>
        public ExecSpecifierResult(
            ICode code,
            bool hasNetVersion,
            TargetFramework netFramework,
            bool hasPlatform,
            PlatformSpec platformSpec,
            bool hasEnvironId,
            string environId,
            bool hasSearchPaths,
            System.Collections.Generic.IEnumerable<string> searchPaths,
            bool hasAsync,
            bool isAsync,
            bool hasContextOptions,
            ReadOnlyContextOptions contextOptions) : base(hasPlatform || hasAsync || hasContextOptions, code)
        {
            _hasNetFramework = hasNetVersion;
            _netFramework = netFramework;
            _hasPlatform = hasPlatform;
            _platformSpec = platformSpec;
            _hasEnvironId = hasEnvironId;
            _environId = environId;
            _hasSearchPaths = hasSearchPaths;
            // Copies the paths into a new array and turns a null sequence into an empty one, so a
            // stored null is never handed out when the flag is set.
            _searchPaths = searchPaths?.ToArray() ?? System.Array.Empty<string>();
            _hasAsync = hasAsync;
            _isAsync = isAsync;
            _hasContextOptions = hasContextOptions;
            _contextOptions = contextOptions;
        }

        public bool TryGetNETRuntimeSpec(out TargetFramework framework)
        {
            framework = _hasNetFramework ? _netFramework : null;
            return _hasNetFramework;
        }

        public bool TryGetPlatformSpec(out PlatformSpec platformSpec)
        {
            platformSpec = _hasPlatform ? _platformSpec : null;
            return _hasPlatform;
        }

        public PlatformSpec GetPlatformSpecOrDefault(PlatformSpec defaultValue)
        {
            if (!_hasPlatform)
                return defaultValue;
            return _platformSpec;
        }

        public bool TryGetEnvironId(out string environId)
        {
            environId = _hasEnvironId ? _environId : null;
            return _hasEnvironId;
        }

        public string GetEnvironIdOrDefault(string defaultValue)
        {
            if (!_hasEnvironId)
                return defaultValue;
            return _environId;
        }

        public bool TryGetSearchPaths(out string[] searchPaths)
        {
            // Returns the stored array itself, so changes a caller makes to it are seen by later
            // callers.
            searchPaths = _hasSearchPaths ? _searchPaths : null;
            return _hasSearchPaths;
        }

        public string[] GetSearchPathsOrDefault(string[] defaultValue)
        {
            if (!_hasSearchPaths)
                return defaultValue;
            return _searchPaths;
        }

        public bool TryGetAsync(out bool isAsync)
        {
            // When no async specifier was found, the out value is false, which only the return
            // value distinguishes from an explicit false.
            isAsync = _hasAsync ? _isAsync : false;
            return _hasAsync;
        }

        public bool GetAsyncOrDefault(bool defaultValue)
        {
            if (!_hasAsync)
                return defaultValue;
            return _isAsync;
        }

        public bool TryGetContextOptions(out ReadOnlyContextOptions contextOptions)
        {
            contextOptions = _hasContextOptions ? _contextOptions : null;
            return _hasContextOptions;
        }

        public ReadOnlyContextOptions GetContextOptionsOrDefault(ReadOnlyContextOptions defaultValue)
        {
            if (!_hasContextOptions)
                return defaultValue;
            return _contextOptions;
        }
    }
}
