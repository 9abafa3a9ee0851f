namespace Rhino.Runtime.Code.Languages
{
    /// <summary>
    /// The query condition to use when matching the result of the query.
    /// </summary>
    public enum MultiLanguageSpecCondition
    {
        /// <summary>
        /// Meaning all of the <see cref="ILanguageSpecifier"/>s
        /// need to match the criteria.
        /// </summary>
        All,
        /// <summary>
        /// Meaning at least one one of the <see cref="ILanguageSpecifier"/>s
        /// need to match the criteria.
        /// </summary>
        Any
    }
}
