/*
 * A set of four flags saying which editor features a language supports. Instances come only from
 * the presets or from combining them: | and + take the union, and & takes the intersection, each
 * producing a new object. Equality compares the hash codes, which encode the four flags exactly.
 */
using System;

namespace Rhino.Runtime.Code.Languages
{
    public class SupportCapabilities : IEquatable<SupportCapabilities>
    {
        #region Presets

        public static SupportCapabilities All { get; } = new SupportCapabilities
        {
            CanDiagnose = true,
            CanFormat = true,
            CanHover = true,
            CanComplete = true
        };
        public static SupportCapabilities Diagnostics { get; } = new SupportCapabilities
        {
            CanDiagnose = true,
        };
        public static SupportCapabilities Formatting { get; } = new SupportCapabilities
        {
            CanFormat = true,
        };
        public static SupportCapabilities Hover { get; } = new SupportCapabilities
        {
            CanHover = true,
        };
        public static SupportCapabilities Completion { get; } = new SupportCapabilities
        {
            CanComplete = true,
        };
        /// <summary>
        /// Holds the same values as a default-constructed instance, since every flag is false.
        /// </summary>
        public static SupportCapabilities None { get; } = new SupportCapabilities
        {
            CanDiagnose = false,
            CanFormat = false,
            CanHover = false,
            CanComplete = false,
        };

        #endregion

        #region Operators

        /// <summary>
        /// Two nulls are equal. A null on the left is not equal to any instance.
        /// </summary>
        public static bool operator ==(SupportCapabilities l, SupportCapabilities r) => l is null ? r is null : l.Equals(r);
        public static bool operator !=(SupportCapabilities l, SupportCapabilities r) => !(l == r);
        public static SupportCapabilities operator +(SupportCapabilities l, SupportCapabilities r) => l | r;
        /// <summary>
        /// Keeps only the flags that both sides have. For example, All &amp; Hover gives a set with
        /// CanHover only.
        /// </summary>
        public static SupportCapabilities operator &(SupportCapabilities l, SupportCapabilities r)
        {
            return new SupportCapabilities
            {
                CanDiagnose = r.CanDiagnose && l.CanDiagnose,
                CanFormat = r.CanFormat && l.CanFormat,
                CanHover = r.CanHover && l.CanHover,
                CanComplete = r.CanComplete && l.CanComplete
            };
        }

        public static SupportCapabilities operator |(SupportCapabilities l, SupportCapabilities r)
        {
            return new SupportCapabilities
            {
                CanDiagnose = r.CanDiagnose || l.CanDiagnose,
                CanFormat = r.CanFormat || l.CanFormat,
                CanHover = r.CanHover || l.CanHover,
                CanComplete = r.CanComplete || l.CanComplete
            };
        }
        #endregion

        #region Overrides

        public bool CanDiagnose { get; protected set; }
        public bool CanFormat { get; protected set; }
        public bool CanHover { get; protected set; }
        public bool CanComplete { get; protected set; }

        /// <summary>
        /// Protected, so outside code obtains instances only through the presets and operators.
        /// </summary>
        protected SupportCapabilities() { }

        public virtual bool Equals(SupportCapabilities other)
        {
            if (other is null)
            {
                return false;
            }

            // This comparison is exact. Each flag adds 0 or 1 as a separate base-23 digit, so no
            // two flag combinations share a hash. None hashes to 4757297 and All to 4770017.
            return GetHashCode() == other.GetHashCode();
        }

        public override bool Equals(object obj)
        {
            if (obj is null)
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            return Equals(obj as SupportCapabilities);
        }

        public override int GetHashCode()
        {
            unchecked // Overflow is fine, just wrap
            {
                int hash = 17;
                hash = hash * 23 + CanDiagnose.GetHashCode();
                hash = hash * 23 + CanFormat.GetHashCode();
                hash = hash * 23 + CanHover.GetHashCode();
                hash = hash * 23 + CanComplete.GetHashCode();
                return hash;
            }
        }

        #endregion
    }
}
