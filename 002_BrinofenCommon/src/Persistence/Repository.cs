/*
 * Generic NHibernate repository in which every method looks up the session of the current unit of
 * work at call time. Calls therefore need an active unit of work and take part in its transaction.
 * Subclasses get QueryOver builders, plus helpers that split a large list into chunks of at most
 * 1000 and run one query per chunk.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using Brinofen.Common.Interfaces.Persistence;
using NHibernate;
using NHibernate.Collection;

namespace Brinofen.Common.Persistence
{
    public class Repository<T> : IRepository<T>, IReadOnlyRepository<T> where T : class
    {
        protected IUnitOfWorkManager UnitOfWorkManager { get; set; }

        protected const int MaximumBatchSize = 1000;

        /// <summary>
        /// Resolves the manager from the StructureMap container, which must have an
        /// IUnitOfWorkManager registered.
        /// </summary>
        public Repository()
        {
            UnitOfWorkManager = StructureMap.ObjectFactory.GetInstance<IUnitOfWorkManager>();
        }

        public Repository(IUnitOfWorkManager unitOfWorkManager)
        {
            UnitOfWorkManager = unitOfWorkManager;
        }

        #region IRepository implementation

        public T GetById(object id)
        {
            var uow = UnitOfWorkManager.CurrentUnitOfWork;
            return uow.Session.Get<T>(id);
        }

        public IEnumerable<T> GetAll()
        {
            var uow = UnitOfWorkManager.CurrentUnitOfWork;
            return uow.Session.QueryOver<T>().List();
        }

        public void Delete(T entity)
        {

            var uow = UnitOfWorkManager.CurrentUnitOfWork;
            uow.Session.Delete(entity);
        }

        public void Save(T entity)
        {
            var uow = UnitOfWorkManager.CurrentUnitOfWork;
            uow.Session.Save(entity);
        }

        public void Update(T entity)
        {
            var uow = UnitOfWorkManager.CurrentUnitOfWork;
            uow.Session.Update(entity);
        }

        public void SaveOrUpdate(T entity)
        {
            var uow = UnitOfWorkManager.CurrentUnitOfWork;
            uow.Session.SaveOrUpdate(entity);
        }

        #endregion

        protected IQueryOver<T, T> GetQuery()
        {
            return UnitOfWorkManager.CurrentUnitOfWork.Session.QueryOver<T>();
        }

        protected IQueryOver<T, T> GetQuery(Expression<Func<T>> alias)
        {
            return UnitOfWorkManager.CurrentUnitOfWork.Session.QueryOver<T>(alias);
        }

        protected IEnumerable<T> BatchQuery<TCollectionType>(
            IEnumerable<TCollectionType> collection,
            Func<IEnumerable<TCollectionType>, IEnumerable<T>> query,
            int batchSize = MaximumBatchSize)
        {
            return BatchProjection<TCollectionType, T>(collection, query, batchSize);
        }
        
        /// <summary>
        /// The collection is materialised once so that Count and each Skip/Take read the same
        /// items. The batch count is the item count divided by batchSize, rounded up: 2500 items
        /// with size 1000 give batches of 1000, 1000 and 500. An empty collection gives an empty
        /// result without calling query. A batchSize of zero throws DivideByZeroException from the
        /// decimal division. Results are concatenated in batch order.
        /// </summary>
        protected IEnumerable<TProjectionType> BatchProjection<TCollectionType, TProjectionType>(
            IEnumerable<TCollectionType> collection,
            Func<IEnumerable<TCollectionType>, IEnumerable<TProjectionType>> query,
            int batchSize = MaximumBatchSize)
        {
            // Larger requests are capped, so asking for 5000 still yields batches of 1000.
            if (batchSize > MaximumBatchSize) batchSize = MaximumBatchSize;
            collection = collection.ToList();
            var count = Convert.ToInt32(Math.Ceiling(collection.Count() / (decimal)batchSize));
            var result = new List<TProjectionType>();
            for (var c = 0; c < count; c++)
            {
                var batch = collection.Skip(c * batchSize).Take(batchSize);
                result.AddRange(query(batch));
            }
            return result;
        }
    }
}
