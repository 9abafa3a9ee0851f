/*
 * Identifies a frame by a single name string. The name is taken either directly or by reflection
 * over a constructor, method or stack frame, and the identifier compares and hashes by that name
 * alone.
 */
using System;
using System.Diagnostics;
using System.Reflection;

namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// Unique identification for a frame in source code
    /// </summary>
    public class ExecFrameId : IEquatable<ExecFrameId>
    {
        public static ExecFrameId Empty { get; } = new();

        public string Name { get; protected set; } = string.Empty;

        #region Ctor

        protected ExecFrameId()
        {
        }

        /// <summary>
        /// Rejects null; any other name is stored as given.
        /// </summary>
        public ExecFrameId(string name)
        {
            if (name == null)
                throw new ArgumentNullException(nameof(name));
            Name = name;
        }
        
        /// <summary>
        /// Resolves the stack frame's method and routes it through the MethodBase constructor, so
        /// the same naming rules apply.
        /// </summary>
        public ExecFrameId(StackFrame stackFrame) : this(stackFrame.GetMethod())
        { }

        public ExecFrameId(ConstructorInfo ctorInfo)
        {
            // A name declared through SourceFrameAttribute takes precedence; otherwise the full
            // constructor representation is used.
            if (SourceFrameAttribute.TryGetFrameName(ctorInfo, out var frameName))
            {
                Name = frameName;
            }
            else
            {
                Name = ctorInfo.GetCtorRepr(full: true);
            }
        }

        public ExecFrameId(MethodBase methodBase)
        {
            // Same precedence as for constructors: an attribute-declared frame name first, else
            // the method's full representation from GetMethodRepr.
            if (SourceFrameAttribute.TryGetFrameName(methodBase, out var frameName))
            {
                Name = frameName;
            }
            else
            {
                Name = methodBase.GetMethodRepr(full: true);
            }
        }

        public ExecFrameId(ExecFrameId frameId)
        {
            Name = frameId.Name;
        }

        #endregion

        #region Equality
        
        public static bool operator != (ExecFrameId left, ExecFrameId right) => !(left == right);
        
        public static bool operator == (ExecFrameId left, ExecFrameId right)
        {
            if (left is null)
                return right is null;
        
            return left.Equals(right);
        }
        
        public virtual bool Equals(ExecFrameId other)
        {
            if (other is null)
                return false;
        
            // string.Equals here is ordinal and case-sensitive, so names differing only in case
            // identify different frames.
            return (Name.Equals(other.Name));
        }
        
        public override bool Equals(object obj)
        {
            if (obj is null)
                return false;
            if (ReferenceEquals(this, obj))
                return true;
        
            return Equals(obj as ExecFrameId);
        }
        
        public override int GetHashCode() => Name.GetHashCode();

        #endregion
    }
}
