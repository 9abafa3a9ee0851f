/*
 * An immutable name and description pair for one signature parameter. The name must be non-empty.
 * A missing description is stored as an empty string, and equality compares both fields.
 */
using System;

namespace Rhino.Runtime.Code.Languages
{
    public readonly struct SignatureParamInfo
    {
        #region Members

        public string Name { get; }
        public string Description { get; }

        #endregion

        #region Constructors

        public SignatureParamInfo(string name, string description = null)
        {
            if (string.IsNullOrEmpty(name))
            {
                throw new ArgumentNullException(nameof(name));
            }

            Name = name;
            // Because null becomes empty, (n, null) and (n, "") are equal.
            Description = description ?? string.Empty;
        }

        #endregion

        #region Operators

        public static bool operator ==(SignatureParamInfo l, SignatureParamInfo r) => l.Equals(r);
        public static bool operator !=(SignatureParamInfo l, SignatureParamInfo r) => !l.Equals(r);
        #endregion

        #region Overrides

        public bool Equals(SignatureParamInfo other) => Name == other.Name
                                                        && Description == other.Description;
        public override bool Equals(object obj) => obj is SignatureParamInfo cs && Equals(cs);
        /// <summary>
        /// The hash uses Name only, which is enough because equal values always have equal names.
        /// </summary>
        public override int GetHashCode() => Name.GetHashCode();

        #endregion
    }
}
