/*
 * A dictionary that is also disposable and adds merge-by-key and remove-by-key operations.
 */
using System;
using System.Collections.Generic;

namespace Brinofen.Common
{
	public interface IThreadSafeDictionary<TKey, TValue> : IDictionary<TKey, TValue>, IDisposable
	{
		void MergeSafe(TKey key, TValue newValue);
        void RemoveSafe(TKey key);
	}
}
