/*
 * Decides whether a cached build of a code unit can be reused. The cache records the code's
 * signature, framework and build kind when it is built. The validity checks compare those against
 * the current code and, when given, the build context's caching policy and storage state.
 */
using System;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Execution
{
    public abstract class CompileCache<TCodeObj> : BuildCache<TCodeObj>
    {
        /// <summary>
        /// Captures the signature the code has right now, so later edits to the code make signature
        /// checks fail.
        /// </summary>
        public CompileCache(Code code, TCodeObj codeObj, TargetFramework framework, BuildKind buildKind) : base(code.Signature, codeObj, framework, buildKind)
        {
        }

        /// <remarks>Does not account for the framework metadata</remarks>
        public virtual bool IsValid(Code code)
        {
            if (code is null)
                throw new ArgumentNullException(nameof(code));
            
            return MatchesSignature(code.Signature);
        }

        public virtual bool IsValid(Code code, TargetFramework framework, BuildContext context)
        {
            if (code is null)
                throw new ArgumentNullException(nameof(code));
            
            if (context is null) 
                throw new ArgumentNullException(nameof(context));

            // if no-cache - rebuild
            if (context.CachePolicy == CachePolicy.NeverCache)
                return false;

            // check kind and framework
            if (MatchesKind(context.BuildKind) && MatchesFramework(framework))
            {
                // unique build cache, no need to check signature
                if (context.CachePolicy == CachePolicy.CacheUniqueBuild)
                    return true;

                // get signature from stored code at state.
                string codeSignature;
                // When the context names a storage state, the signature is read from the code as
                // serialized at that state instead of from the live code object. This way the
                // cache is matched against that state's content.
                if (context.StorageState is StorageState state)
                    codeSignature = code.Serializer.Read(state, code).Signature;
                else 
                    codeSignature = code.Signature;

                // Reached only when the policy is neither NeverCache nor CacheUniqueBuild and both
                // kind and framework already match.
                return MatchesSignature(codeSignature);
            }
            
            // A kind or framework mismatch invalidates the cache under any policy.
            return false;
        }
    }
}
