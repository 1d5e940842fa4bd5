namespace Brinofen.Common.Data
{
	using System;
	using System.Collections;
	using System.Collections.Generic;
	using System.Data.SqlTypes;

	/// <summary>
	/// Exposes the Data Access Object interface, which describes the "standard" methods to implement.
	/// </summary>
	public interface IDao<T, TCol, TId>
		where TCol : IList
	{
		/// <summary>
		/// Retrieves a single instance from the Database based on its Id attribute.
		/// </summary>
		/// <param name="id">Id of requested instance.</param>
		T GetById(TId id);

		/// <summary>
		/// Retrieves all Entities from the Database.
		/// </summary>
		TCol GetAll();

		/// <summary>
		/// Retrieves all Entities from the Database by comparing the supplied exampleInstance.
		/// </summary>
		/// <param name="exampleInstance">Instance with exemplary properties</param>
		TCol GetByExample(T exampleInstance);

		/// <summary>
		/// Saves the supplied object to the Database.
		/// </summary>
		/// <param name="entity">Object to persist.</param>
		int Save(T entity);

		/// <summary>
		/// Removes the supplied object from the Database.
		/// </summary>
		/// <param name="entity">Object to remove.</param>
		int Delete(T entity);
	}
}
