/*
 * Holds a compiled build product together with the signature, target framework and build kind it
 * was built for. Derived caches use the protected Matches helpers to decide whether a stored
 * object can be reused for a new request. Disposal follows the standard pattern: the public
 * Dispose calls the virtual Dispose(true), which does nothing here, and subclasses override it to
 * release the cached object.
 */
using System;

namespace Rhino.Runtime.Code.Execution
{
    public abstract class BuildCache<TCacheObject> : IDisposable
    {
        public string Signature { get; }

        public TCacheObject CachedObject { get; }
        
        public TargetFramework TargetFramework { get; }
        
        public BuildKind BuildKind { get; }

        protected BuildCache(string signature, TCacheObject cachedObject, TargetFramework framework, BuildKind buildKind)
        {
            Signature = signature;
            CachedObject = cachedObject;
            TargetFramework = framework;
            BuildKind = buildKind;
        }

        protected bool MatchesFramework(TargetFramework framework)
        {
            return framework == TargetFramework;
        }
        protected bool MatchesKind(BuildKind buildKind)
        {
            return buildKind == BuildKind;
        }
        protected bool MatchesSignature(string signature)
        {
            // A null argument is compared as an empty string, so a cache whose Signature is empty
            // matches a null request.
            return Signature.Equals(signature ?? string.Empty);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Empty here, so disposing the base class releases nothing, including CachedObject.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
        }
    }
}
