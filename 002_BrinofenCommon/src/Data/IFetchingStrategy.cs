namespace Brinofen.Common.Data
{
    using System;
    using System.Collections.Generic;
    using NHibernate;

    /// <summary>
    /// An interface describing a fetching strategy.
    /// </summary>
    /// <typeparam name="T">The object type to fetch.</typeparam>
    public interface IFetchingStrategy<T>
    {
        /// <summary>
        /// Gets the properties to join.
        /// </summary>
        /// <returns>A list of properties to join accompanied with their corresponding <see cref="FetchMode"/>.</returns>
        IEnumerable<KeyValuePair<String, FetchMode>> GetPropertiesToFetch();
    }
}
