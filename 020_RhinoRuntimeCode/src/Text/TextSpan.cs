/*
 * Pairs a TextRange with the text it covers and compares spans by both values. Neither value can
 * be null. Subclasses can reassign Range, while Text is fixed once the constructor runs.
 */
using System;
using System.Text;

namespace Rhino.Runtime.Code.Text
{
    public class TextSpan : IEquatable<TextSpan>
    {
        public TextRange Range
        {
            get; protected set;
        }
        = TextRange.Empty;

        public string Text
        {
            get;
        }
        = string.Empty;

        public TextSpan(
            TextRange range,
            string text
        )
        {
            // The cast to object checks the reference directly, so no == overload on TextRange
            // runs.
            if ((object)range == null)
            {
                throw new ArgumentNullException(nameof(range));
            }
            if (text == null)
            {
                throw new ArgumentNullException(nameof(text));
            }
            Range = range;
            Text = text;
        }

        /// <summary>
        /// Copies the Range and Text of the given span into the new one.
        /// </summary>
        public TextSpan(TextSpan span)
        {
            Range = span.Range;
            Text = span.Text;
        }

        #region IEquatable
        public static bool operator !=(TextSpan left, TextSpan right)
        {
            return !(left == right);
        }

        public static bool operator ==(TextSpan left, TextSpan right)
        {
            // The casts to object keep the null tests from re-entering this operator. Two nulls
            // are equal, and a null is never equal to a span.
            if ((object)left != null)
            {
                return left.Equals(right);
            }
            return (object)right == null;
        }

        public virtual bool Equals(TextSpan other)
        {
            if ((object)other == null)
            {
                return false;
            }

            return Range.Equals(other.Range) &&
                Text == other.Text
            ;
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }
            if ((object)this == obj)
            {
                return true;
            }

            // The as cast turns any object that is not a TextSpan into null, and Equals(TextSpan)
            // returns false for null.
            return Equals(obj as TextSpan);
        }

        public override int GetHashCode()
        {
            // Only Range goes into the hash, so spans that differ only in Text share a hash code
            // but still compare unequal.
            return Range.GetHashCode();
        }
        #endregion

        public override string ToString()
        {
            var str = new StringBuilder();
            var rangeAsText = Range.ToString();
            // Drops the last character of the range's string form, then adds a space and Text
            // after it.
            str.Append(rangeAsText.Substring(0, rangeAsText.Length - 1));
            str.Append(' ');
            str.Append(Text);

            return str.ToString();
        }
    }
}
