/*
 * Extends the framework keyed collection with bulk adding and with replacing a stored item by key;
 * subclasses supply GetKeyForItem.
 */
using System.Collections.Generic;

namespace Brinofen.Common.Collections {
    public abstract class KeyedCollection<TKey, TItem> : System.Collections.ObjectModel.KeyedCollection<TKey, TItem>
    {
        public KeyedCollection() : base()
        {}

        public KeyedCollection(IEnumerable<TItem> items)
        {
            AddRange(items);
        }

        public void AddRange(IEnumerable<TItem> items)
        {
            foreach(TItem item in items)
            {
                base.Add(item);
            }
        }

        /// <summary>
        /// Swaps the new item into the slot of the stored item with the same key; the indexer
        /// throws KeyNotFoundException if no item has that key.
        /// </summary>
        public virtual void UpdateItem(TItem item)
        {
            TKey key = GetKeyForItem(item);
            TItem itemToRemove = this[key];
            if (itemToRemove != null)
            { 
                this.SetItem(this.IndexOf(itemToRemove), item); 
            }
        }
    }
}
