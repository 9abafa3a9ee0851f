namespace Commands.Commands.Audit3dmFile
{
    /// <summary>
    /// A record of a slice
    /// </summary>
    public class SliceRecord
    {
        /// <summary>
        /// Only the Id is kept, not the element's contents.
        /// </summary>
        public System.Guid Id { get; set; }
    }
}
