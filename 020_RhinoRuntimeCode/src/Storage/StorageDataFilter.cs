namespace Rhino.Runtime.Code.Storage
{
    /// <summary>
    /// Filter byte data for matches.
    /// </summary>
    public abstract class StorageDataFilter : StorageFilter
    {
        public const int MAX_LINES = 32;

        /// <summary>
        /// Test if the storage exists and the <see cref="StorageData"/> matches the filter.
        /// </summary>
        public abstract bool Matches(StorageData data);
        /// <summary>
        /// Tests whatever Load returns, and exceptions from Load propagate to the caller.
        /// </summary>
        public override bool Matches(IStorage storage) => Matches(storage.Load().Data);
    }
}
