#nullable enable

using System.Collections;
using System.Security.Cryptography;
using System.Text;
using System.Linq;
using System.Collections.Generic;
using System;

namespace Rhino.Runtime.Code.Environments
{
    /// <summary>A collection of <see cref="PackageSpec"/>.</summary>
    public class PackageSpecSet<TPackageSpec> : IReadOnlyCollection<TPackageSpec>, IEquatable<PackageSpecSet<TPackageSpec>> where TPackageSpec : PackageSpec
    {
        /// <summary>A set of <see cref="PackageSpec"/>.</summary>
        public PackageSpecSet(IEnumerable<PackageSpec> pkgs)
        {
            // Specs of other concrete types are dropped silently, so the set may hold fewer items
            // than were passed in.
            _pkgs = pkgs.OfType<TPackageSpec>().ToHashSet()!;
        }

        /// <summary>A set of <see cref="PackageSpec"/>.</summary>
        public PackageSpecSet(IEnumerable<TPackageSpec> pkgs)
        {
            _pkgs = pkgs.ToHashSet()!;
        }

        #region Properties
        /// <summary>A signature built from the name and version of all of the packages in this set.</summary>
        public string Signature
        {
            get
            {
                // An empty set yields an empty signature, so all empty sets compare equal.
                if (_pkgs.Count == 0)
                {
                    return string.Empty;
                }

                var sb = new StringBuilder();
                // Ordinal sorting makes the signature independent of set iteration order and of
                // the current culture.
                foreach (string pkg in _pkgs.Select(p => p.ToString()).OrderBy(s => s, StringComparer.Ordinal))
                {
                    sb.Append(pkg);
                }

                // The MD5 bytes are decoded as UTF-8 text rather than hex, so the result is only
                // usable for comparison, not display.
                lock (s_hasher)
                {
                    return Encoding.UTF8.GetString(s_hasher.ComputeHash(Encoding.UTF8.GetBytes(sb.ToString())));
                }
            }
        }
        #endregion Properties

        #region Implementation of IReadOnlyCollection{TPackageSpec}
        /// <summary>The number of elements in the <see cref="PackageSpecSet{TPackageSpec}"/>.</summary>
        public int Count => _pkgs.Count;
        #endregion Implementation of IReadOnlyCollection{TPackageSpec}

        #region Membership
        /// <summary>Is <paramref name="item"/> contained in the set?</summary>
        /// <param name="item">The item to check for.</param>
        /// <returns>Whether or not <paramref name="item"/> is in the set.</returns>
        public bool Contains(TPackageSpec item) => _pkgs.Contains(item);
        #endregion Membership

        #region Implementation of IEnumerable
        /// <summary>Gets the enumerator for the <see cref="PackageSpecSet{TPackageSpec}"/>.</summary>
        /// <returns>A <see cref="IEnumerator"/> that enumerates each package in the set.</returns>
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        /// <summary>Gets the enumerator for the <see cref="PackageSpecSet{TPackageSpec}"/>.</summary>
        /// <returns>A <see cref="IEnumerator{T}"/> that enumerates each package in the set.</returns>
        public IEnumerator<TPackageSpec> GetEnumerator() => _pkgs.GetEnumerator();
        #endregion Implementation of IEnumerable

        #region Implementation of IEquatable<TPackageSpec>
        /// <summary>Tests if two <see cref="PackageSpecSet{TPackageSpec}"/> are the same.</summary>
        /// <param name="other">The <see cref="PackageSpecSet{TPackageSpec}"/> to check.</param>
        /// <returns><see langword="true"/> if both <see cref="PackageSpecSet{TPackageSpec}"/> hold the same packages, otherwise <see langword="false"/>.</returns>
        public bool Equals(PackageSpecSet<TPackageSpec>? other)
        {
            if (other is null)
            {
                return false;
            }

            // Equality compares signatures, so two sets are equal exactly when their sorted
            // package strings hash the same, regardless of element type or reference.
            return Signature.Equals(other.Signature);
        }

        /// <inheritdoc cref="Equals(PackageSpecSet{TPackageSpec}?)"/>
        public override bool Equals(object? obj) => Equals(obj as PackageSpecSet<TPackageSpec>);
        #endregion Implementation of IEquatable<TPackageSpec>

        #region Overrides of object
        /// <summary>Gets this <see cref="PackageSpecSet{TPackageSpec}"/>'s hashcode.</summary>
        /// <returns>The hashcode.</returns>
        public override int GetHashCode()
        {
            // Hashes the same signature Equals uses, keeping hashing consistent with equality;
            // each call rehashes every package.
            return Signature.GetHashCode();
        }
        #endregion Overrides of object

        #region Private members

        /// <summary>
        /// One hasher instance is shared by every set of this closed generic type.
        /// </summary>
        private static readonly HashAlgorithm s_hasher = MD5.Create();
        private readonly HashSet<TPackageSpec> _pkgs;
        #endregion Private members
    }
}
