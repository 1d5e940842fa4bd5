using System;
using System.Collections.Generic;
using System.Data.Common;

namespace Brinofen.Common.Data
{
    /// <summary>
    ///   Implements a hierarchical connection scope, that can be used to encapsulate code working against a single database connection.
    /// </summary>
    /// <remarks>
    ///   <para>
    ///     This version implements a hierarchy of scopes, where the top scope the one that is ultimately responsible for closing and
    ///     disposing of the connection.
    ///   </para>
    ///   <para>
    ///    This implementation does support a hierarchy of connections. This requires that inner scopes assume the responsibility of closing and
    ///    disposing of connections they open. Currently these methods use a <see cref="DbProviderFactory"/> and connection string to create connections.
    ///    Should the need arise these methods could be extended to support connection creation by other means.
    ///   </para>
    /// </remarks>
    public sealed class DbConnectionScope : IDisposable
    {
        /// <summary>
        ///   Gets the current scope for this thread.
        /// </summary>
        public static DbConnectionScope Current
        {
            get { return _currentScope; }
        }

        /// <summary>
        ///   Construct a new <see cref="DbConnectionScope"/> instance.
        /// </summary>
        public DbConnectionScope()
        {
            // The prior scope is linked before this one becomes current, forming the per-thread
            // chain used in Dispose.
            _priorScope = _currentScope;
            _connections = new Dictionary<object, DbConnection>();
            _currentScope = this;
        }

        /// <summary>
        ///   Construct a new <see cref="DbConnectionScope"/> instance, using a specific object key and provider connection.
        /// </summary>
        public DbConnectionScope(object key, DbConnection connection) : this()
        {
            AddConnection(key, connection);
        }

        /// <summary>
        ///   Add a connection associated with a specific object key.
        /// </summary>
        public void AddConnection(object key, DbConnection connection)
        {
            CheckDisposed();
            // A null key maps to a private sentinel because a Dictionary cannot hold a null key.
            if (key == null)
                key = _nullKey;

            // An existing entry for the key is replaced without disposing the old connection.
            _connections[key] = connection;
        }

        /// <summary>
        ///   Gets a value indicating whether a connection is associated with a given object key.
        /// </summary>
        public bool ContainsKey(object key)
        {
            CheckDisposed();
            if (key == null)
                key = _nullKey;

            return _connections.ContainsKey(key);
        }

        /// <summary>
        ///   Dispose of this scope.
        /// </summary>
        public void Dispose()
        {
            if (!IsDisposed)
            {
                // If we are the top-most scope that is being disposed, clear the _currentScope static
                if (ReferenceEquals(_currentScope, this))
                {
                    // Find the top-most non-disposed scope and make it the current scope for this thread
                    var newScope = _priorScope;
                    while (newScope != null)
                    {
                        if (!newScope.IsDisposed)
                            break;

                        newScope = newScope._priorScope;
                    }
                    _currentScope = newScope;
                }

                // Store the connections locally for disposal, but clear connection references before disposing to make sure
                // connections are not accessed after being disposed.
                var connections = _connections;
                // Nulling the dictionary marks the scope disposed before the connections are
                // released, so re-entrant calls fail through CheckDisposed.
                _connections = null;

                foreach (var connection in connections.Values)
                {
                    connection.Dispose();
                }
            }
        }

        /// <summary>
        ///   Get a connection associated with a specific object key.
        /// </summary>
        /// <remarks>
        /// Throws a <see cref="KeyNotFoundException"/> if no connection is associated with the specified key.
        /// </remarks>
        public DbConnection GetConnection(object key)
        {
            CheckDisposed();
            if (key == null)
                key = _nullKey;

            return _connections[key];
        }

        /// <summary>
        ///   Get an open connection of the specified <see cref="DbProviderFactory"/> that is appropriate for use with
        ///   a specified connection string.
        /// </summary>
        /// <remarks>
        ///   <para>
        ///     If a matching connection is not found in the current scope, a new connection will be created, associated
        ///     with the scope, and opened.
        ///   </para>
        /// </remarks>
        public DbConnection GetOpenConnection(DbProviderFactory factory, string connectionString)
        {
            CheckDisposed();
            // Connections are shared per connection string, so equal strings in one scope reuse a
            // single connection.
            var key = (connectionString != null ? (object)connectionString : _nullKey);
            DbConnection connection;
            if (!_connections.TryGetValue(key, out connection))
            {
                connection = factory.CreateConnection();
                connection.ConnectionString = connectionString;
                _connections[key] = connection;
            }

            // Make sure the connection is open
            if (connection.State == System.Data.ConnectionState.Closed)
                connection.Open();

            return connection;
        }

        private bool IsDisposed
        {
            get { return _connections == null; }
        }

        private void CheckDisposed()
        {
            if (IsDisposed)
                throw new ObjectDisposedException("DbConnectionScope");
        }

        /// <summary>
        /// ThreadStatic keeps each thread's chain separate; the initialiser only runs on the first
        /// thread, so other threads begin with null anyway.
        /// </summary>
        [ThreadStatic]
        private static DbConnectionScope _currentScope = null;

        private static object _nullKey = new object();

        private DbConnectionScope _priorScope;
        private Dictionary<object, DbConnection> _connections;
    }
}
