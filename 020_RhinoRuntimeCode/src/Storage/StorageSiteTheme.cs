using System;

using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage
{
    /// <summary>
    /// Represents configurable display options for the <see cref="IStorageSite"/>.
    /// </summary>
    public struct StorageSiteTheme
        : IEquatable<StorageSiteTheme>,
            ISerializable
    {
        /// <summary>
        /// No Appearance is set, so under | and + this value overrides nothing.
        /// </summary>
        public static StorageSiteTheme Empty { get; } = new StorageSiteTheme();

        /// <summary>
        /// The site appearance.
        /// </summary>
        public Appearance? Appearance { get; set; }

        #region constructors
        public StorageSiteTheme(StorageSiteTheme options) : this()
        {
            Appearance = options.Appearance;
        }
        #endregion

        #region operators
        public static bool operator ==(StorageSiteTheme l, StorageSiteTheme r) => l.Equals(r);
        public static bool operator !=(StorageSiteTheme l, StorageSiteTheme r) => !l.Equals(r);

        /// <summary>
        /// Returns a new <see cref="StorageSiteTheme"/> with the values from <paramref name="r"/>
        /// overriding the values in <paramref name="l"/>.
        /// </summary>
        public static StorageSiteTheme operator +(StorageSiteTheme l, StorageSiteTheme r) => l | r;

        /// <summary>
        /// Returns the values in <paramref name="l"/> that differ from the values in <paramref name="r"/>.
        /// </summary>
        public static StorageSiteTheme operator -(StorageSiteTheme l, StorageSiteTheme r)
        {
            var result = new StorageSiteTheme();

            // Unchanged options stay null. Example: A - A gives null, and A - B gives A.
            if (r.Appearance != l.Appearance) result.Appearance = l.Appearance;

            return result;
        }

        /// <summary>
        /// Returns the values in <paramref name="l"/> that are the same as the values in <paramref name="r"/>.
        /// </summary>
        public static StorageSiteTheme operator &(StorageSiteTheme l, StorageSiteTheme r)
        {
            var result = new StorageSiteTheme();

            // When both sides are null, the result also stays null.
            if (r.Appearance == l.Appearance) result.Appearance = l.Appearance;

            return result;
        }
        /// <summary>
        /// Returns a new <see cref="StorageSiteTheme"/> combining the values from
        /// <paramref name="l"/> and <paramref name="r"/>.
        /// </summary>
        public static StorageSiteTheme operator |(StorageSiteTheme l, StorageSiteTheme r)
        {
            // Example: A | null gives A, and A | B gives B.
            var result = new StorageSiteTheme();

            // if "r" doesn't have this option,
            // use the "l" value
            result.Appearance = r.Appearance ?? l.Appearance;

            return result;
        }
        #endregion

        #region methods
        public readonly bool Equals(StorageSiteTheme other) => Appearance == other.Appearance;
        public readonly override bool Equals(object obj) => (obj is StorageSiteTheme theme) && Equals(theme);
        /// <summary>
        /// A null Appearance hashes to 0.
        /// </summary>
        public readonly override int GetHashCode() => Appearance.GetHashCode();
        #endregion

        #region io
        public void Read(IReader reader)
        {
            // A missing key leaves Appearance as it was instead of clearing it. Write emits
            // "theme", which the second lookup picks up.
            if (reader.TryReadEnum("appearance", out Appearance appearance) || reader.TryReadEnum("theme", out appearance))
                Appearance = appearance;
        }
        public readonly void Write(IWriter writer)
        {
            // Nothing is written for a null Appearance, so reading back leaves the option unset.
            if (Appearance is not null)
                writer.WriteEnum("theme", Appearance.Value);
        }
        #endregion
    }
}
