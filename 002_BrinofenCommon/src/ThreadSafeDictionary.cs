/*
 * Locks is a set of thin wrappers over ReaderWriterLockSlim's enter and exit calls.
 * ThreadSafeDictionary keeps a private Dictionary and wraps each member's access in a using of
 * ReadLock, WriteLock or ReadOnlyLock on its one _locks instance. Lookups take the read lock and
 * mutations take the write lock. RemoveSafe first takes the upgradeable lock and takes the write
 * lock only when the key exists. Keys, Values and the enumerator copy the contents inside the
 * lock, so callers work on a snapshot that later writes do not change.
 */
using System.Collections;
using System.Collections.Generic;
using System.Threading;

namespace Brinofen.Common
{
    /// <summary>
    /// Takes and releases the three kinds of lock of a ReaderWriterLockSlim; "read only" is the
    /// upgradeable read lock.
    /// </summary>
    public static class Locks
    {
        public static void GetReadLock(ReaderWriterLockSlim locks) { locks.EnterReadLock(); }
        public static void ReleaseReadLock(ReaderWriterLockSlim locks) { locks.ExitReadLock(); }
        public static void GetReadOnlyLock(ReaderWriterLockSlim locks) { locks.EnterUpgradeableReadLock(); }
        public static void ReleaseReadOnlyLock(ReaderWriterLockSlim locks) { locks.ExitUpgradeableReadLock(); }
        public static void GetWriteLock(ReaderWriterLockSlim locks) { locks.EnterWriteLock(); }
        public static void ReleaseWriteLock(ReaderWriterLockSlim locks) { locks.ExitWriteLock(); }
    }

    /// <summary>
    /// A dictionary guarded by a reader/writer lock. Enumeration works on a copy taken under the
    /// read lock; MergeSafe adds a value into the one already held when the values are
    /// IAggregatable.
    /// </summary>
    public class ThreadSafeDictionary<TKey, TValue> : IThreadSafeDictionary<TKey, TValue>
    {
        private readonly Dictionary<TKey, TValue> _dict = new Dictionary<TKey, TValue>();
        /// <summary>
        /// SupportsRecursion lets a thread that already holds this lock enter it again instead of
        /// getting a LockRecursionException.
        /// </summary>
        private readonly ReaderWriterLockSlim _locks = new ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion);

        /// <summary>
        /// The lookup and the store happen under one write lock, so two concurrent merges on a
        /// missing key cannot both decide to insert. When the held value is IAggregatable, Sum is
        /// called on it and the stored reference stays the same, and any value Sum returns is
        /// discarded. A missing key, or a value that is not aggregatable, is simply overwritten
        /// with newValue.
        /// </summary>
        public void MergeSafe(TKey key, TValue newValue)
        {
            using (new WriteLock(_locks))
            {
                TValue existing;
                if (_dict.TryGetValue(key, out existing) && existing is IAggregatable<TValue>)
                    ((IAggregatable<TValue>)existing).Sum(newValue);
                else
                    _dict[key] = newValue;
            }
        }

        /// <summary>
        /// Only one thread at a time can hold the upgradeable lock, but plain readers can still run
        /// while it is held. The exclusive write lock is entered only when there is something to
        /// remove, so a missing key returns without ever blocking readers.
        /// </summary>
        public void RemoveSafe(TKey key)
        {
            using (new ReadOnlyLock(_locks))
            {
                if (!_dict.ContainsKey(key))
                    return;
                using (new WriteLock(_locks))
                    _dict.Remove(key);
            }
        }

        public TValue this[TKey key]
        {
            // Like the inner Dictionary, the getter throws KeyNotFoundException for a missing key.
            // Use TryGetValue when absence is expected.
            get { using (new ReadLock(_locks)) return _dict[key]; }
            set { using (new WriteLock(_locks)) _dict[key] = value; }
        }

        public bool TryGetValue(TKey key, out TValue value)
        {
            using (new ReadLock(_locks)) return _dict.TryGetValue(key, out value);
        }

        public void Add(TKey key, TValue value) { using (new WriteLock(_locks)) _dict.Add(key, value); }
        public bool Remove(TKey key) { using (new WriteLock(_locks)) return _dict.Remove(key); }
        public bool ContainsKey(TKey key) { using (new ReadLock(_locks)) return _dict.ContainsKey(key); }
        /// <summary>
        /// The List copy is built while the lock is held, so the returned collection can be read
        /// without the lock and does not change when the dictionary does.
        /// </summary>
        public ICollection<TKey> Keys { get { using (new ReadLock(_locks)) return new List<TKey>(_dict.Keys); } }
        public ICollection<TValue> Values { get { using (new ReadLock(_locks)) return new List<TValue>(_dict.Values); } }
        public int Count { get { using (new ReadLock(_locks)) return _dict.Count; } }
        public bool IsReadOnly { get { return false; } }
        public void Clear() { using (new WriteLock(_locks)) _dict.Clear(); }
        public void Add(KeyValuePair<TKey, TValue> item) { Add(item.Key, item.Value); }
        public bool Contains(KeyValuePair<TKey, TValue> item) { using (new ReadLock(_locks)) return ((ICollection<KeyValuePair<TKey, TValue>>)_dict).Contains(item); }
        public bool Remove(KeyValuePair<TKey, TValue> item) { using (new WriteLock(_locks)) return ((ICollection<KeyValuePair<TKey, TValue>>)_dict).Remove(item); }

        public void CopyTo(KeyValuePair<TKey, TValue>[] array, int arrayIndex)
        {
            using (new ReadLock(_locks)) ((ICollection<KeyValuePair<TKey, TValue>>)_dict).CopyTo(array, arrayIndex);
        }

        public IEnumerator<KeyValuePair<TKey, TValue>> GetEnumerator()
        {
            // The enumerator walks a List copied under the read lock, so iteration holds no lock.
            // Changes made after the copy is taken do not appear in it.
            using (new ReadLock(_locks)) return new List<KeyValuePair<TKey, TValue>>(_dict).GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        /// <summary>
        /// Once the lock is disposed, further calls on this dictionary fail, because
        /// ReaderWriterLockSlim throws ObjectDisposedException.
        /// </summary>
        public void Dispose() { _locks.Dispose(); }
    }
}
