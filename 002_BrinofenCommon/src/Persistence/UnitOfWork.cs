/*
 * Wraps one NHibernate session and its transaction, which open together on the first read of
 * Session and end through Commit or Dispose. Nested units reuse the parent's session; the parent
 * counts them in _nesting, and Commit throws while any are still counted. Dispose rolls back
 * anything not committed. Cleanup disposes the transaction and session once, so after Commit the
 * Session getter returns null rather than opening a new session. Commit mode Never forbids
 * committing and forbids nesting a committing child inside it.
 */
using System;
using System.Data;
using Brinofen.Common.Interfaces.Persistence;
using Brinofen.Common.Persistence.Enums;
using NHibernate;
using NHibernate.Context;

namespace Brinofen.Common.Persistence
{
    public class UnitOfWork : IUnitOfWork
    {
        private readonly UnitOfWorkManager _unitOfWorkManager;
        /// <summary>
        /// Nested units created and not yet released; Commit requires zero, and
        /// ReleaseNestedUnitOfWork throws rather than go below zero.
        /// </summary>
        private int _nesting;
        private bool _disposed;
        /// <summary>
        /// Set by Cleanup, and never reset; keeps the Session getter from opening a second session
        /// once this unit has committed or rolled back.
        /// </summary>
        private bool _cleanedUp;
        protected ITransaction _transaction;
        protected ISession _session;
        protected IsolationLevel _isolationLevel;
        protected readonly ISessionFactory _sessionFactory;

        /// <summary>
        /// Child unit that shares the parent's session and never commits the transaction itself;
        /// committing or disposing it only decrements the parent's nesting count.
        /// </summary>
        internal class NestedUnitOfWork : IUnitOfWork
        {
            private readonly UnitOfWorkCommit _unitOfWorkCommit;
            private readonly UnitOfWork _parentUnitOfWork;
            private bool _committed;
            private bool _disposed;

            internal NestedUnitOfWork(UnitOfWork parentUnitOfWork, UnitOfWorkCommit unitOfWorkCommit)
            {
                _parentUnitOfWork = parentUnitOfWork;
                _unitOfWorkCommit = unitOfWorkCommit;
            }

            public IUnitOfWork CreateNestedUnitOfWork(UnitOfWorkCommit commit)
            {
                throw new NotSupportedException();
            }

            public void ReleaseNestedUnitOfWork()
            {
                throw new NotSupportedException();
            }

            public ISession Session { get { return _parentUnitOfWork.Session; } }

            public void Dispose()
            {
                if (_disposed)
                {
                    return;
                }
                _disposed = true;
                // A Never child can't call Commit, so it is released here; a committing child
                // disposed without Commit stays counted, and the parent's Commit then throws.
                if (_unitOfWorkCommit == UnitOfWorkCommit.Never)
                {
                    _parentUnitOfWork.ReleaseNestedUnitOfWork();
                }
            }

            public void Commit()
            {
                if (_committed)
                { 
                    return;
                }
                if (_unitOfWorkCommit == UnitOfWorkCommit.Never)
                {
                    throw new InvalidOperationException("Commitment of UnitOfWork not allowed with UnitOfWorkCommit.Never specified.");
                }
                // Set before releasing, so a second Commit returns early instead of decrementing
                // the parent's count twice.
                _committed = true;
                _parentUnitOfWork.ReleaseNestedUnitOfWork();
            }

            public void Evict(object obj)
            {
                _parentUnitOfWork.Evict(obj);
            }
        }


        /// <summary>
        /// The commit mode for this unit of work
        /// </summary>
        protected internal UnitOfWorkCommit UnitOfWorkCommit { get; set; }

        /// <summary>
        /// Isolation defaults to ReadUncommitted when none is given.
        /// </summary>
        protected internal UnitOfWork(ISessionFactory sessionFactory)
            : this(sessionFactory, IsolationLevel.ReadUncommitted)
        {
        }

        protected internal UnitOfWork(ISessionFactory sessionFactory, IsolationLevel isolationLevel)
        {
            _sessionFactory = sessionFactory;
            _isolationLevel = isolationLevel;

            UnitOfWorkCommit = UnitOfWorkCommit.Required;
        }

        protected internal UnitOfWork(ISessionFactory sessionFactory, UnitOfWorkManager unitOfWorkManager, UnitOfWorkCommit unitOfWorkCommit, IsolationLevel isolationLevel)
            : this(sessionFactory, isolationLevel)
        {
            _unitOfWorkManager = unitOfWorkManager;
            UnitOfWorkCommit = unitOfWorkCommit;
        }

        /// <summary>
        /// Create a nested unit of work, with the specified commitment mode
        /// </summary>
        /// <exception cref="InvalidOperationException">Thrown if a committing unit of work is nested in one that never commits</exception>
        /// <param name="unitOfWorkCommit">The commitment mode of the nested unit of work</param>
        public IUnitOfWork CreateNestedUnitOfWork(UnitOfWorkCommit unitOfWorkCommit)
        {
            // Example: a Never parent with a Required child throws, while a Required parent may
            // nest a Never child.
            if (UnitOfWorkCommit == UnitOfWorkCommit.Never && unitOfWorkCommit != UnitOfWorkCommit.Never)
            {
                throw new InvalidOperationException("Commit mode of nested unit of work is less restrictive than parent unit of work");
            }
            _nesting++;
            return new NestedUnitOfWork(this, unitOfWorkCommit);
        }

        public void ReleaseNestedUnitOfWork()
        {
            if (_nesting == 0)
            {
                throw new InvalidOperationException("Nested units of work are imbalanced");
            }
            _nesting--;
        }

        public ISession Session
        {
            get
            {
                if (_disposed)
                {
                    throw new ObjectDisposedException(GetType().Name);
                }

                // A unit that never reads Session never opens a session or transaction.
                if (_session == null && !_cleanedUp)
                {
                    _session = _sessionFactory.OpenSession();
                    _transaction = _session.BeginTransaction(_isolationLevel);
                }
                return _session;
            }
        }

        /// <summary>Commits this instance.</summary>
        public void Commit()
        {
            if (UnitOfWorkCommit == UnitOfWorkCommit.Never)
            {
                throw new InvalidOperationException("Commitment of UnitOfWork not allowed with UnitOfWorkCommit.Never specified.");
            }

            if (_nesting > 0)
            {
                throw new InvalidOperationException("Nested units of work were not properly committed");
            }

            try
            {
                // Returns without committing if no session was opened or the transaction is no
                // longer active; the finally block still runs Cleanup.
                if (_session == null || _transaction == null || !_session.IsOpen || !_transaction.IsActive)
                    return;

                _transaction.Commit();

            }
            finally
            {
                // Runs even when Commit throws, so a failed commit leaves nothing open for Dispose
                // to roll back.
                Cleanup();
            }
        }

        public void Evict(object obj)
        {
            if (_session == null)
            {
                return;
            }
            _session.Evict(obj);
        }

        public void Dispose()
        {
            if (_disposed)
            {
                return;
            }

            // Clears the manager's current unit before the rollback, so it is cleared whether or
            // not the rollback succeeds.
            if (_unitOfWorkManager != null)
            {
                _unitOfWorkManager.CurrentUnitOfWork = null;
            }

            try
            {
                // After a successful Commit both fields are null, so disposal skips the rollback.
                if (_session != null && _transaction != null)
                    Rollback();
            }
            finally
            {
                Cleanup();
            }

            _disposed = true;
        }

        private void Rollback()
        {
            try
            {
                if (_session == null || _transaction == null)
                    return;

                    _transaction.Rollback();
  
            }
            finally
            {
                // Dispose calls Cleanup again afterwards; the _cleanedUp check makes that second
                // call return at once.
                Cleanup();
            }
        }

        private void Cleanup()
        {
            if (_cleanedUp)
            {
                return;
            }

            // The transaction is disposed before the session that owns it.
            if (_transaction != null)
            {
                _transaction.Dispose();
                _transaction = null;
            }

            if (_session != null)
            {
                _session.Dispose();
                _session = null;
            }

            _cleanedUp = true;
        }
    }
}
