using System.Collections.Generic;

namespace Commands.Commands.Audit3dmFile
{
    /// <summary>
    /// The result what's in the slice and what's not
    /// </summary>
    public class SliceResult<T>
    {
        public IEnumerable<Element<T>> Elements { get; set; }
        /// <summary>
        /// The size of Elements alone, kept apart from RemainingElements.
        /// </summary>
        public double ElementsSize { get; set; }
        /// <summary>
        /// What did not fit in this slice, kept for the next one.
        /// </summary>
        public IEnumerable<Element<T>> RemainingElements { get; set; }
    }
}
