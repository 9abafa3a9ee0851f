/*
 * Describes one item of type T by its size in bytes, identifiers, kinds, depth and state flags,
 * and can nest further items of the same type through SubElements.
 */
using System.Collections.Generic;
using Rhino;
using Rhino.Collections;
using Rhino.DocObjects;

namespace Commands.Commands.Audit3dmFile
{
    /// <summary>
    /// Class to store an element.
    /// </summary>
    public class Element<T>
    {
        public T Object { get; set; }
        public long SizeInBytes { get; set; }
        public System.Guid Id { get; set; }
        public ObjectType ObjectType { get; set; }
        public ModelComponentType ModelComponentType { get; set; }
        public RenderContentKind RenderContentKind { get; set; }
        public int Depth { get; set; }
        public bool IsSyntheticLayer { get; set; }
        /// <summary>
        /// IsValid is the only flag that starts true; the others start false.
        /// </summary>
        public bool IsValid { get; set; } = true;
        public bool IsUserData { get; set; }
        public bool IsHidden { get; set; }
        public bool IsLocked { get; set; }
        /// <summary>
        /// With no initializer, SubElements is null rather than an empty list until it is assigned.
        /// </summary>
        public List<Element<T>> SubElements { get; set; }
    }
}
