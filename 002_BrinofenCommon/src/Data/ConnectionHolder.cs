/*
 * Holds an open connection behind the IDbTransaction interface so callers can scope it with using;
 * disposing closes it once.
 */
using System;
using System.Data;

namespace Brinofen.Common.Data
{
    public class ConnectionHolder : IDbTransaction, IDisposable
    {
        private bool _disposed;
        public IDbConnection Connection { get; set; }

        public void Commit()
        {
            throw new NotImplementedException();
        }

        public IsolationLevel IsolationLevel
        {
            get { throw new NotImplementedException(); }
        }

        public void Rollback()
        {
            throw new NotImplementedException();
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(bool disposing)
        {
            // The flag makes repeat Dispose calls do nothing; a null or already-closed connection
            // is skipped.
            if (!_disposed)
            {
                if (Connection != null && Connection.State == ConnectionState.Open)
                    Connection.Close();
                _disposed = true;
            }
        }
    }
}
