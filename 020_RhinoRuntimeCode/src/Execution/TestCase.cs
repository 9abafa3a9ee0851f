/*
 * Represents a test case identified only by its title; equality, the == and != operators and the
 * hash code all use that title, so two instances with the same title act as one key in sets and
 * dictionaries.
 */
using System;

namespace Rhino.Runtime.Code.Execution
{
    public class TestCase : IEquatable<TestCase>
    {
        public string Title{ get; } 

        public TestCase(string title)
        {
            // Rejects null, empty and whitespace-only titles, so Title is never null and
            // GetHashCode cannot throw.
            if (string.IsNullOrWhiteSpace(title))
                throw new ArgumentNullException(nameof(title));

            Title = title;
        }

        #region Operators

        public static bool operator !=(TestCase left, TestCase right)
        {
            return !(left == right);
        }

        public static bool operator ==(TestCase left, TestCase right)
        {
            // Two nulls are equal; a null left side with a non-null right side is unequal;
            // otherwise the check defers to Equals.
            if (left is null)
                return right is null;

            return left.Equals(right);
        }

        #endregion

        #region Implementation of IEquatable<TestCase>

        public virtual bool Equals(TestCase other)
        {
            if (other is null)
                return false;

            return this.Title == other.Title;
        }

        public override bool Equals(object obj)
        {
            if (obj is null)
                return false;

            if (ReferenceEquals(this, obj))
                return true;

            return Equals(obj as TestCase);
        }

        public override int GetHashCode()
        {
            return this.Title.GetHashCode();
        }

        #endregion
    }
}
