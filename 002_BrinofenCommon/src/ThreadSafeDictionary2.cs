/*
 * Wraps a private Dictionary so that every member runs under one shared lock object, letting
 * several threads read and write it. Direct enumeration throws NotSupportedException. Keys and
 * Values instead return List copies taken inside the lock, so callers iterate a snapshot that
 * later writes don't change. Separate calls are not atomic together, but TryRemoveSafe does its
 * check and removal under a single lock.
 */
using System;
using System.Collections.Generic;

namespace Brinofen.Common
{
    /// <summary>
    /// Thread safe but still needs to be copy constructed to avoid enumeration issue
    /// </summary>
    /// <typeparam name="TKey">The type of the key.</typeparam>
    /// <typeparam name="TValue">The type of the value.</typeparam>
    public class ThreadSafeDictionary2<TKey, TValue> : IDictionary<TKey, TValue>
    {
        #region ICollection<KeyValuePair<TKey,TValue>> Members
        /// <summary>
        /// Throws rather than enumerating, because an enumerator would walk the live dictionary
        /// after the lock had been released.
        /// </summary>
        public System.Collections.Generic.IEnumerator<KeyValuePair<TKey, TValue>> GetEnumerator()
        {
            throw new NotSupportedException("Cannot enumerate a threadsafe dictionary.  Instead, enumerate the keys or values collection");
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            throw new NotSupportedException("Cannot enumerate a threadsafe dictionary.  Instead, enumerate the keys or values collection");
        }

        public void Add(KeyValuePair<TKey, TValue> item)
        {
            lock (_lock)
            {
                _dict.Add(item);
            }
        }

        public void Clear()
        {
            lock (_lock)
            {
                _dict.Clear();
            }
        }

        public bool Contains(KeyValuePair<TKey, TValue> item)
        {
            lock (_lock)
            {
                return _dict.Contains(item);
            }
        }

        public void CopyTo(KeyValuePair<TKey, TValue>[] array, int arrayIndex)
        {
            lock (_lock)
            {
                _dict.CopyTo(array, arrayIndex);
            }
        }

        public bool Remove(KeyValuePair<TKey, TValue> item)
        {
            lock (_lock)
            {
                return _dict.Remove(item);
            }
        }

        public int Count
        {
            get
            {
                lock (_lock)
                {
                    return _dict.Count;
                }
            }
        }

        public bool IsReadOnly
        {
            get
            {
                lock (_lock)
                {
                    return _dict.IsReadOnly;
                }
            }
        }
        #endregion

        #region IDictionary Members
        public bool ContainsKey(TKey key)
        {
            lock (_lock)
            {
                return _dict.ContainsKey(key);
            }
        }

        public void Add(TKey key, TValue value)
        {
            lock (_lock)
            {
                // Throws ArgumentException when the key already exists, as Dictionary.Add does.
                _dict.Add(key, value);
            }
        }

        public bool Remove(TKey key)
        {
            lock (_lock)
            {
                return _dict.Remove(key);
            }
        }

        public bool TryGetValue(TKey key, out TValue value)
        {
            lock (_lock)
            {
                return _dict.TryGetValue(key, out value);
            }
        }

        public TValue this[TKey key]
        {
            get
            {
                lock (_lock)
                {
                    // Throws KeyNotFoundException for a missing key; TryGetValue avoids that.
                    return _dict[key];
                }
            }
            set
            {
                lock (_lock)
                {
                    _dict[key] = value;
                }
            }
        }

        public ICollection<TKey> Keys
        {
            get
            {
                lock (_lock)
                {
                    // Copies the keys while holding the lock; returning _dict.Keys itself would
                    // give out a live view that other threads could change during enumeration.
                    return new List<TKey>(_dict.Keys);
                }
            }
        }

        public ICollection<TValue> Values
        {
            get
            {
                lock (_lock)
                {
                    return new List<TValue>(_dict.Values);
                }
            }
        }

        /// <summary>
        /// Same as TryRemoveSafe but discards the result, so removing a missing key is silently
        /// ignored.
        /// </summary>
        public void RemoveSafe(TKey key)
        {
            TryRemoveSafe(key);
        }

        /// <summary>
        /// Checks and removes within one lock, so no other thread can remove the key between the
        /// two steps; returns false when the key was absent.
        /// </summary>
        public bool TryRemoveSafe(TKey key)
        {
            lock (_lock)
            {
                if (_dict.ContainsKey(key))
                {
                    _dict.Remove(key);
                    return true;
                }
            }
            return false;
        }
        #endregion

        /// <summary>
        /// The single lock shared by every member; all access to _dict goes through it.
        /// </summary>
        private readonly object _lock = new object();
        private readonly IDictionary<TKey, TValue> _dict = new Dictionary<TKey, TValue>();
    }
}
