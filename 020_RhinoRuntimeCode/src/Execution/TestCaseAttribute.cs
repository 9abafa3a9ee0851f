/*
 * Marks a method as a test case, at most once per method and not inherited; Arguments is always
 * empty.
 */
using System;

namespace Rhino.Runtime.Code.Execution
{
    [AttributeUsage(AttributeTargets.Method, Inherited = false, AllowMultiple = false)]
    public sealed class TestCaseAttribute : Attribute
    {
        public object[] Arguments { get; }

        public TestCaseAttribute()
        {
            this.Arguments = Array.Empty<object>();
        }
    }
}
