namespace Rhino.Runtime.Code.Storage;

using System;

/// <summary>
/// Storage filter base class.
/// </summary>
public abstract class StorageFilter
    : IStorageFilter
{
    /// <summary>
	/// Determines whether the specified storage matches.
	/// </summary>
	/// <param Name="storage">The storage.</param>
	/// <returns><c>true</c> if the specified storage matches; otherwise, <c>false</c>.</returns>
    public abstract bool Matches(IStorage storage);

    /// <summary>
    /// Gets the Description flag.
    /// </summary>
    public string Description { get; protected set; }

    /// <summary>
    /// Gets a value indicating whether this instance is read only.
    /// </summary>
    /// <value><c>true</c> if this instance is read only; otherwise, <c>false</c>.</value>
    public bool IsReadOnly { get; protected set; }

    /// <summary>
    /// Base constructor
    /// </summary>
    protected StorageFilter()
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="StorageFilter"/> class.
    /// </summary>
    /// <param Name="description">The general Description of the filter.</param>
    /// <param Name="readOnly">if set to <c>true</c> [read only].</param>
    /// <exception cref="System.ArgumentException">description</exception>
    protected StorageFilter(string description, bool readOnly)
    {
        // Every filter must carry a description that is not null, empty or whitespace, or
        // ArgumentException is thrown. Callers that default only a null description still fail on
        // blank text.
        if (string.IsNullOrWhiteSpace(description))
        {
            throw new ArgumentException("description");
        }

        this.Description = description;
        this.IsReadOnly = readOnly;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="StorageFilter" /> class from another filter.
    /// </summary>
    /// <param Name="filter">The filter.</param>
    /// <exception cref="System.ArgumentNullException">filter</exception>
    protected StorageFilter(StorageFilter filter)
    {
        // Derived copy constructors rely on this throwing before they read the source's own
        // members.
        if (filter == null)
        {
            throw new ArgumentNullException("filter");
        }

        // Description and flag are copied as they stand, without the blank-description check the
        // other constructor applies.
        this.Description = filter.Description;
        this.IsReadOnly = filter.IsReadOnly;
    }

    #region IEquatable<IStorageFilter> Implementation

    /// <inheritdoc/>
    public abstract bool Equals(IStorageFilter other);
    
    #endregion
}
