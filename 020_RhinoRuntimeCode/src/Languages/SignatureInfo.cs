/*
 * An immutable value that describes a call signature: its text, its description, its parameters
 * and which parameter is active. Equality compares the text, the description and the parameters in
 * order. It ignores ParameterIndex, so the same signature with a different active parameter
 * compares equal.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Languages
{
    public readonly struct SignatureInfo : IEquatable<SignatureInfo>
    {
        #region Members

        public string Text { get; }
        public string Description { get; }
        public SignatureParamInfo[] Parameters { get; }
        public int ParameterIndex { get; }

        #endregion

        #region Constructors

        public SignatureInfo(string text, string description)
        {
            // An empty text is rejected too, and it throws ArgumentNullException just as a null
            // text does.
            if (string.IsNullOrEmpty(text))
            {
                throw new ArgumentNullException(nameof(text));
            }

            if (description is null)
            {
                throw new ArgumentNullException(nameof(description));
            }

            Text = text;
            Description = description;
            Parameters = Array.Empty<SignatureParamInfo>();
            ParameterIndex = 0;
        }

        public SignatureInfo(string text, string description, IEnumerable<SignatureParamInfo> parameters, int activeParamIndex)
            : this(text, description)
        {
            if (parameters is null)
            {
                throw new ArgumentNullException(nameof(parameters));
            }

            // The parameters are copied into a new array, so later changes to the caller's
            // sequence do not affect this value.
            Parameters = parameters.ToArray();
            ParameterIndex = activeParamIndex;
        }

        #endregion

        #region Operators

        public static bool operator ==(SignatureInfo l, SignatureInfo r) => l.Equals(r);
        public static bool operator !=(SignatureInfo l, SignatureInfo r) => !l.Equals(r);

        #endregion

        #region Overrides

        /// <summary>
        /// ParameterIndex is left out. The hash uses Text alone, which stays consistent because
        /// equal values always share Text.
        /// </summary>
        public bool Equals(SignatureInfo other) => Text == other.Text
                                                   && Description == other.Description
                                                   && Parameters.SequenceEqual(other.Parameters);
        public override bool Equals(object obj) => obj is SignatureInfo cs && Equals(cs);
        public override int GetHashCode() => Text.GetHashCode();

        #endregion
    }
}
