using System;
using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage
{
    /// <summary>
    /// Defines the appearance options for the storage site context.
    /// </summary>
    public struct StorageSiteContextTheme : IEquatable<StorageSiteContextTheme>, ISerializable
    {
        /// <summary>
        /// Gets an <see cref="StorageSiteContextTheme"/> supporting nothing.
        /// </summary>
        public static StorageSiteContextTheme Empty { get; } = new StorageSiteContextTheme();

        /// <summary>
        /// Gets or sets the appearance.
        /// </summary>
        public Appearance? Appearance { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="StorageSiteContextTheme"/> struct with nothing.
        /// </summary>
        public StorageSiteContextTheme(StorageSiteContextTheme options)
        {
            Appearance = options.Appearance;
        }

        /// <summary>
        /// Equality operator.
        /// </summary>
        public static bool operator ==(StorageSiteContextTheme l, StorageSiteContextTheme r)
        {
            return l.Equals(r);
        }

        /// <summary>
        /// Inequality operator.
        /// </summary>
        public static bool operator !=(StorageSiteContextTheme l, StorageSiteContextTheme r)
        {
            return !l.Equals(r);
        }

        /// <summary>
        /// Includes flags from another and refines boolean flags.
        /// </summary>
        public static StorageSiteContextTheme operator +(StorageSiteContextTheme l, StorageSiteContextTheme r)
        {
            // Addition is the same as union.
            return l | r;
        }

        /// <summary>
        /// Excludes flags from another and refines set flags.
        /// </summary>
        public static StorageSiteContextTheme operator -(StorageSiteContextTheme l, StorageSiteContextTheme r)
        {
            // Clears Appearance where both sides agree and otherwise keeps the left value.
            // Example: Dark minus Dark gives null, and Dark minus null gives Dark.
            return new StorageSiteContextTheme()
            {
                Appearance = l.Appearance == r.Appearance ? null : l.Appearance,
            };
        }

        /// <summary>
        /// Intersects flags with another and resolves option conflicts.
        /// </summary>
        public static StorageSiteContextTheme operator &(StorageSiteContextTheme l, StorageSiteContextTheme r)
        {
            // Keeps Appearance only when both sides agree, including both null.
            return new StorageSiteContextTheme
            {
                Appearance = l.Appearance == r.Appearance ? l.Appearance : null
            };
        }

        /// <summary>
        /// Unifies flags with another and resolves option conflicts.
        /// </summary>
        public static StorageSiteContextTheme operator |(StorageSiteContextTheme l, StorageSiteContextTheme r)
        {
            // The right side wins when it is set, and the left value is the fallback.
            return new StorageSiteContextTheme
            {
                Appearance = r.Appearance ?? l.Appearance
            };
        }

        /// <inheritdoc/>
        public bool Equals(StorageSiteContextTheme other)
        {
            // Equality compares Appearance, the only state.
            return Appearance == other.Appearance;
        }

        /// <inheritdoc/>
        public override bool Equals(object obj)
        {
            if (obj is StorageSiteContextTheme other)
            {
                return Equals(other);
            }
            return false;
        }


        /// <inheritdoc/>
        public override int GetHashCode()
        {
            // 17 * 23 is 391, added to the nullable's hash. A null Appearance hashes to 0, giving
            // 391.
            return
            unchecked(17 * 23) +
            Appearance.GetHashCode();
        }

        /// <inheritdoc/>
        public void Read(IReader reader)
        {
            // A missing key leaves the current Appearance untouched.
            if (reader.TryReadEnum("appearance", out Appearance appearance))
            {
                Appearance = appearance;
            }
        }

        /// <inheritdoc/>
        public void Write(IWriter writer)
        {
            // A null Appearance writes nothing, so reading the data back keeps the reader's
            // existing value.
            if (Appearance != null)
            {
                writer.WriteEnum("appearance", Appearance.Value);
            }
        }
    }
}
