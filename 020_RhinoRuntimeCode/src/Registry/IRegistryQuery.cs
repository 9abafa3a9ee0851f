using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace Rhino.Runtime.Code.Registry;

    /// <summary>
    /// Provides a queryable collection of all registered items.
    /// </summary>
    public interface IRegistryQuery<TItem, TItemSpec, TRegistryQuery> :
        IEnumerable<TItem>
        where TItemSpec : RegistrySpec
        where TRegistryQuery : IRegistryQuery<TItem, TItemSpec, TRegistryQuery>
    {
        #region Collection

        /// <summary>
        /// Returns the number of items registered in the collection.
        /// </summary>
        int Count { get; }

        #endregion

        #region Query

        /// <summary>
        /// Tries to find all matching items of the collection
        /// without the need to check for null.
        /// </summary>
        /// <returns>
        /// True if at least one item is matched; otherwise false.
        /// </returns>
        bool Contains(TItem target);

        /// <summary>
        /// Tries to find all matching items of the collection
        /// without the need to check for null.
        /// </summary>
        bool Contains<TTargetType>() where TTargetType : TItem;
            
        /// <summary>
        /// Tries to find all matching items of the collection
        /// without the need to check for null.
        /// </summary>
        IEnumerable<TItem> Query();

        /// <summary>
        /// Filters return the query type itself, so calls can be chained.
        /// </summary>
        TRegistryQuery OfType<T>();
        TRegistryQuery WherePasses(TItemSpec query);
        TRegistryQuery WherePasses(Func<TItem, bool> predicate);
        #endregion
    }

    /// <summary>
    /// Provides a queryable collection of all registered items.
    /// </summary>
    public interface IRegistryVersionedQuery<TItem, TItemSpec, TRegistryQuery> :
        IRegistryQuery<TItem, TItemSpec, TRegistryQuery>
        where TItemSpec : RegistryVersionedSpec
        where TRegistryQuery : IRegistryVersionedQuery<TItem, TItemSpec, TRegistryQuery>
    {
        /// <summary>
        /// Tries to find the latest matching version of an item for the collection
        /// without the need to check for null.
        /// </summary>
        TItem QueryLatest();

        /// <summary>
        /// Tries to find the latest matching version of an item for the collection
        /// without the need to check for null.
        /// </summary>
        TItem QueryLatest(TItemSpec spec);
    }
