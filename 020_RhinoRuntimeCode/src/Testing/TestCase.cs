/*
 * Names a test case and compares cases by title. Also declares an attribute that can be placed
 * once on a method.
 */
using System;

namespace Rhino.Runtime.Code.Testing
{
    public class TestCase : IEquatable<TestCase>
    {
        public string Title { get; }

        public TestCase(string title)
        {
            // Whitespace-only titles are rejected too, with ArgumentNullException.
            if (string.IsNullOrWhiteSpace(title)) throw new ArgumentNullException(nameof(title));
            Title = title;
        }

        public static bool operator !=(TestCase left, TestCase right)
        {
            return !(left == right);
        }

        public static bool operator ==(TestCase left, TestCase right)
        {
            // Null on the left equals only null on the right.
            if (left is null) return right is null;
            return left.Equals(right);
        }

        public virtual bool Equals(TestCase other)
        {
            if (other is null) return false;
            // String == is ordinal and case-sensitive, so "A" and "a" differ.
            return Title == other.Title;
        }

        public override bool Equals(object obj)
        {
            if (obj is null) return false;
            if (ReferenceEquals(this, obj)) return true;
            return Equals(obj as TestCase);
        }

        public override int GetHashCode()
        {
            // Title is never null after construction, so hashing it stays consistent with Equals.
            return Title.GetHashCode();
        }
    }
    
    [AttributeUsage(AttributeTargets.Method, Inherited = false, AllowMultiple = false)]
    public sealed class TestCaseAttribute : Attribute { }
}
