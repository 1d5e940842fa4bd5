/*
 * Generic NHibernate repository over an injected session: it reads entities by id, saves and
 * deletes each in its own read-committed transaction, applies a fetching strategy's fetch modes to
 * criteria queries, and splits large input collections into batches before running a caller's
 * query on each.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using NHibernate;
using NHibernate.Criterion;

namespace Brinofen.Common.Data
{
	public class BaseRepository<TEntity, TId> where TEntity : class
	{
		protected const int MaximumBatchSize = 1000;
		protected ISession Session { get; set; }

		public BaseRepository(ISession session)
		{
			Session = session;
		}
		/// <summary>
		/// Get queries the database immediately; Load may return an uncomputed proxy that fails
		/// only when a missing row is first accessed.
		/// </summary>
		public virtual TEntity GetById(TId id)
		{
			return Session.Get<TEntity>(id);
		}

		public virtual TEntity LoadById(TId id)
		{
			return Session.Load<TEntity>(id);
		}

		public virtual void Save(TEntity entity)
		{
			using (var tx = Session.BeginTransaction(IsolationLevel.ReadCommitted))
			{
				Session.SaveOrUpdate(entity);
				tx.Commit();
			}
		}

		public virtual void Delete(TEntity entity)
		{
			using (var tx = Session.BeginTransaction(IsolationLevel.ReadCommitted))
			{
				Session.Delete(entity);
				tx.Commit();
			}
		}

		protected void ConfigureFetchingStrategy<T>(IFetchingStrategy<T> fetchingStrategy, ICriteria criteria)
		{
			if (fetchingStrategy == null) return;
			foreach (var propertyToFetch in fetchingStrategy.GetPropertiesToFetch())
			{
				criteria.SetFetchMode(propertyToFetch.Key, propertyToFetch.Value);
			}
		}

		protected void ConfigureFetchingStrategy<T>(IFetchingStrategy<T> fetchingStrategy, IQueryOver<T> queryOver)
		{
			ConfigureFetchingStrategy(fetchingStrategy, queryOver.UnderlyingCriteria);
		}

		/// <summary>
		/// Static, so it evicts from the session resolved through IoC rather than this instance's
		/// Session.
		/// </summary>
		public static void Evict(TEntity entity)
		{
			IoC.Resolve<ISession>().Evict(entity);
		}
		
		protected IEnumerable<TEntity> BatchQuery<TCollectionType>(IEnumerable<TCollectionType> collection, Func<IEnumerable<TCollectionType>, IEnumerable<TEntity>> query, int batchSize = MaximumBatchSize)
		{
			return BatchProjection<TCollectionType, TEntity>(collection, query, batchSize);
		}

		protected IEnumerable<TProjectionType> BatchProjection<TCollectionType, TProjectionType>(IEnumerable<TCollectionType> collection, Func<IEnumerable<TCollectionType>, IEnumerable<TProjectionType>> query, int batchSize = MaximumBatchSize)
		{
			// Requests above 1000 are lowered to 1000; smaller sizes are kept.
			if (batchSize > MaximumBatchSize) batchSize = MaximumBatchSize;
			// Materialized once so Count and each Skip do not re-enumerate a lazy source.
			collection = collection.ToList();
			var results = new List<TProjectionType>();
			// Example: 2500 items at size 1000 gives ceiling(2.5) = 3 batches of 1000, 1000 and
			// 500; an empty collection gives zero batches and an empty result.
			var numberOfBatches =
				Convert.ToInt32(
					Math.Ceiling((decimal)collection.Count() / batchSize));
			for (var i = 0; i < numberOfBatches; i++)
			{
				var batch = collection.Skip((i * batchSize)).Take(batchSize);
				results.AddRange(query(batch));
			}
			return results;
		}
	}
}
