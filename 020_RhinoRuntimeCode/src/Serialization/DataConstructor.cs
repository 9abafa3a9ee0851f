using System;

namespace Rhino.Runtime.Code.Serialization
{
    /// <summary>
    /// Represents an attribute that specifies that a constructor is a data constructor.
    /// This attribute cannot be inherited by derived classes, and only one instance
    /// can be applied to a constructor.
    /// </summary>
    [AttributeUsage(AttributeTargets.Constructor, Inherited = false, AllowMultiple = false)]
    public sealed class DataConstructor : Attribute
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="DataConstructor"/> class.
        /// </summary>
        public DataConstructor() { }
    }
}
