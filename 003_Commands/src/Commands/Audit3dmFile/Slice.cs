using System.Collections.Generic;

namespace Commands.Commands.Audit3dmFile
{
    /// <summary>
    /// A record of a slice of the file.
    /// </summary>
    public class Slice<T>
    {
        /// <summary>
        /// Stored as a double although element sizes are whole bytes.
        /// </summary>
        public double Size { get; set; }
        public IEnumerable<Element<T>> Elements { get; set; }
        /// <summary>
        /// Slices nest the same way elements do.
        /// </summary>
        public IEnumerable<Slice<T>> SubSlices { get; set; }
    }
}
