/*
 * Declares the persistence contracts built on NHibernate. A unit of work holds an ISession and
 * commits it, and can open and release a nested unit. A manager creates units of work and exposes
 * the current one, which storage holds. Repositories split reads by id from the write operations.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Brinofen.Common.Persistence.Enums;
using NHibernate;

namespace Brinofen.Common.Interfaces.Persistence
{
    public interface IUnitOfWork : IDisposable
    {
        ISession Session { get; }
        void Commit();
        void Evict(object obj);
        IUnitOfWork CreateNestedUnitOfWork(UnitOfWorkCommit unitOfWorkCommit);
        void ReleaseNestedUnitOfWork();
    }

    public interface IUnitOfWorkManager
    {
        IUnitOfWork CurrentUnitOfWork { get; }
        IUnitOfWork CreateUnitOfWork(UnitOfWorkCommit unitOfWorkCommit);
        IUnitOfWork CreateUnitOfWork(UnitOfWorkCommit unitOfWorkCommit, IsolationLevel isolationLevel);
    }

    public interface IUnitOfWorkStorage
    {
        IUnitOfWork Current { get; set; }
    }

    public interface IReadOnlyRepository<T> where T : class
    {
        T GetById(object id);
        IEnumerable<T> GetAll();
    }

    public interface IRepository<T> where T : class
    {
        void Delete(T entity);
        void Save(T entity);
        void Update(T entity);
        void SaveOrUpdate(T entity);
    }
}
