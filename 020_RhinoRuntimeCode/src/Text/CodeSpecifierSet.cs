using System.Collections;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Text
{
    /// <summary>
    /// A collection of code specifiers ready to specify a source location.
    /// </summary>
    public sealed class CodeSpecifierSet : IEnumerable<ICodeSpecifier>
    {
        /// <summary>
        /// Set semantics: adding the same specifier twice registers it once, using its equality.
        /// </summary>
        readonly HashSet<ICodeSpecifier> _specifiers = new HashSet<ICodeSpecifier>();
        readonly Code _code;

        public CodeSpecifierSet(Code code)
        {
            _code = code;
        }

        /// <summary>
        /// Attempt to do the specifying.
        /// </summary>
        /// <typeparam name="TResult">Kind of specified location in which is desired.</typeparam>
        /// <param name="result">Result of the specifying.</param>
        /// <returns>True if specified, false if not.</returns>
        public bool TrySpecify<TResult>(out TResult result)
        {
            result = default;

            // HashSet order is unspecified, so when several specifiers return a matching type,
            // which one wins is not defined.
            foreach (var specifier in _specifiers)
            {
                // Specify runs again for every call, and a null result never matches the type
                // test, so it is skipped.
                if (specifier.Specify(_code) is TResult specified)
                {
                    result = specified;
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Specify location in code.
        /// </summary>
        /// <typeparam name="TResult">Kind of specified location in which is desired.</typeparam>
        /// <returns>Specified location.</returns>
        /// <exception cref="CodeException">Unable to specify requested code location.</exception>
        public TResult Specify<TResult>() where TResult : CodeSpecifierResult
        {
            // Unlike TrySpecify, a miss throws rather than returning false, and TResult must
            // derive from CodeSpecifierResult.
            foreach (var specifier in _specifiers)
                if (specifier.Specify(_code) is TResult result)
                    return result;

            throw new CodeException($"No specifiers provide result of type {typeof(TResult)}");
        }

        /// <summary>
        /// Number of registered code specifiers.
        /// </summary>
        public int Count => _specifiers.Count;

        /// <summary>
        /// Check for presence of code specifier.
        /// </summary>
        /// <param name="specifier">Speifier to check.</param>
        /// <returns>True if registered, false if not.</returns>
        public bool Contains(ICodeSpecifier specifier)
        {
            return _specifiers.Contains(specifier);
        }

        /// <summary>
        /// Register a specifier.
        /// </summary>
        /// <param name="specifier">Specifier to register.</param>
        public void Add(ICodeSpecifier specifier)
        {
            _specifiers.Add(specifier);
        }

        /// <summary>
        /// Unregister a specifier.
        /// </summary>
        /// <param name="specifier">Specifier to unregister.</param>
        /// <returns>True if unregistered, false if the specifier was not found.</returns>
        public bool Remove(ICodeSpecifier specifier)
        {
            return _specifiers.Remove(specifier);
        }

        /// <summary>
        /// Clear all registered specifiers.
        /// </summary>
        public void Clear()
        {
            _specifiers.Clear();
        }

        /// <inheritdoc/>
        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <inheritdoc/>
        public IEnumerator<ICodeSpecifier> GetEnumerator()
        {
            return _specifiers.GetEnumerator();
        }
    }
}
