namespace Brinofen.Common.Data
{
	using System.Collections;
	using System.Data;

	/// <summary>
	/// Interface for Daos that enlist command objects as part of transactions.
	/// </summary>
	public interface ITransactionalDao<T, TCol, TId> : IDao<T, TCol, TId> where TCol : IList
	{
		/// <summary>
		/// Saves supplied object to the database under the specified transaction 
		/// </summary>
		/// <param name="entity">The object to save.</param>
		/// <param name="trans">Transaction in which command object will be enlisted.</param>
		int Save(T entity, IDbTransaction trans);
	}
}
