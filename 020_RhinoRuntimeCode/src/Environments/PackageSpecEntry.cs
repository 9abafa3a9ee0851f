using Rhino.Runtime.Code.Storage;
using Rhino.Runtime.Code.Text;
using System;
using System.Text;

namespace Rhino.Runtime.Code.Environments
{
    /// <summary>
    /// Deifnes a abstract specification file entry
    /// </summary>
    public class PackageSpecEntry : IEquatable<PackageSpecEntry>
    {
        /// <summary>
        /// Directive of the entry
        /// </summary>
        public PackageSpecDirective Directive { get; }
        /// <summary>
        /// Range of the directive in the specified file
        /// </summary>
        public TextRange Range { get; protected set; }

        /// <summary>
        /// The signature or the entry
        /// </summary>
        public string Signature { get; protected set; }

        /// <summary>
        /// Signature is computed once here from the directive's set and the range. Later changes to
        /// Range do not update it.
        /// </summary>
        public PackageSpecEntry(TextRange range, PackageSpecDirective directive)
        {
            // Checked first because ComputeSignature dereferences Directive.SpecSet.
            if (directive == null) { throw new ArgumentNullException(nameof(directive)); }

            Range = range;
            Directive = directive;

            // Must follow the assignments above, since ComputeSignature reads both Range and
            // Directive.
            Signature = ComputeSignature();

        }
        /// <summary>
        /// Copy constructor
        /// </summary>
        public PackageSpecEntry(PackageSpecEntry specEntry)
        {
            // Reuses the source's signature instead of computing it again.
            Range = specEntry.Range;
            Directive = specEntry.Directive;
            Signature = specEntry.Signature;
        }

        protected string ComputeSignature()
        {
            var sb = new StringBuilder();
            // The directive itself is not hashed, so two entries with the same set signature and
            // the same range text get the same signature.
            sb.Append(Directive.SpecSet.Signature);
            sb.Append(Range.ToString());
            return StorageData.ComputeSignature(Encoding.UTF8.GetBytes(sb.ToString()));
        }


        #region Comparison

        /// <summary>
        /// Verifies if two entries are equal
        /// </summary>
        public virtual bool Equals(PackageSpecEntry? other)
        {
            if (other == null)
            {
                return false;
            }

            // Equality rests on Signature alone. GetHashCode uses Range, and equal ranges in the
            // same set yield equal signatures.
            return Signature.Equals(other.Signature);
        }

        /// <summary>
        /// Verifies if two entries are equal
        /// </summary>
        public override bool Equals(object? obj)
        {
            if (obj == null) { return false; }
            if (ReferenceEquals(this, obj)) { return true; }

            return Equals(obj as PackageSpecEntry);
        }

        /// <summary>
        /// Standard hash code override
        /// </summary>
        public override int GetHashCode() => Range.GetHashCode();

        #endregion //Comparison
    }
}
