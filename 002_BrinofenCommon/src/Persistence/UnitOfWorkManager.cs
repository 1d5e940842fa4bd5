/*
 * Creates units of work and tracks the current one through the injected storage, so the scope of
 * "current" depends on which storage is supplied.
 */
using System;
using System.Data;
using Brinofen.Common.Interfaces.Persistence;
using Brinofen.Common.Persistence.Enums;
using NHibernate;

namespace Brinofen.Common.Persistence
{
    public class UnitOfWorkManager : IUnitOfWorkManager
    {
        private readonly ISessionFactory _sessionFactory;
        private readonly IUnitOfWorkStorage _storage;

        public UnitOfWorkManager(ISessionFactory sessionFactory, IUnitOfWorkStorage storage)
        {
            if (storage == null)
                throw new ArgumentNullException("storage");
            _sessionFactory = sessionFactory;
            _storage = storage;
        }

        /// <summary>
        /// Throws rather than returning null when no unit of work is stored.
        /// </summary>
        public IUnitOfWork CurrentUnitOfWork
        {
            get
            {
                var uow = _storage.Current;
                if (uow == null)
                    throw new Exception("No unit of work available.");
                return uow;
            }
            internal set { _storage.Current = value; }
        }

        /// <summary>
        /// Defaults to ReadUncommitted isolation.
        /// </summary>
        public IUnitOfWork CreateUnitOfWork(UnitOfWorkCommit unitOfWorkCommit)
        {
            return CreateUnitOfWork(unitOfWorkCommit, IsolationLevel.ReadUncommitted);
        }

        /// <summary>
        /// When a unit of work is already current, the call nests inside it and isolationLevel is
        /// not used; ManualIsolated cannot nest and throws. Only a new outermost unit of work is
        /// stored as current here.
        /// </summary>
        public virtual IUnitOfWork CreateUnitOfWork(UnitOfWorkCommit unitOfWorkCommit, IsolationLevel isolationLevel)
        {
            var current = _storage.Current;
            if (current != null)
            {
                if (unitOfWorkCommit == UnitOfWorkCommit.ManualIsolated)
                    throw new InvalidOperationException(
                        "Attempted to create a nested unit of work with UnitOfWorkCommit.ManualIsolated.");
                return CurrentUnitOfWork.CreateNestedUnitOfWork(unitOfWorkCommit);
            }

            current = new UnitOfWork(_sessionFactory, this, unitOfWorkCommit, isolationLevel);
            _storage.Current = current;
            return current;
        }
    }
}
