namespace TheSwarm
{
    /// <summary>
    /// Specifies the type of a project.
    /// </summary>
    public enum SwarmProjectType
    {
        /// <summary>
        /// Unset, or unknown project type.
        /// </summary>
        unset,

        /// <summary>
        /// Represents a .NET Class library / DLL project.
        /// </summary>
        assembly,

        /// <summary>
        /// Represents a Userobject (.ghuser) project.
        /// </summary>
        userobject
    }
    /// <summary>
    /// Enum representing the draw styles for the Grasshopper Display mode.
    /// </summary>
    enum DisplayMode
    {
        /// <summary>
        /// Nothing is drawn.
        /// </summary>
        None,
        Icon,
        Dot
    }
    /// <summary>
    /// Sorting options.
    /// </summary>
    enum SortMode
    {
        /// <summary>
        /// Apart from None, each member has active and inactive Sort_ bitmaps with the same name.
        /// </summary>
        None,
        Hue,
        Name,
        Author,
        Search
    }
}
