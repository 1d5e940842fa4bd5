/*
 * Exercises the static CommonCache, EntityBase equality through its Items dictionary,
 * KeyedCollection.UpdateItem and CollectionUtility.CreateDelimitedString. The cache test relies on
 * CommonCache working without a web host and uses state shared across the process.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Brinofen.Common.Cache;
using Brinofen.Common.Collections;
using Brinofen.Common.Domain;
using Xunit;

namespace Brinofen.Common.Tests
{
    public class CacheAndCollectionTests
    {
        [Fact]
        public void CommonCache_keeps_replaces_removes_and_clears_entries_outside_a_web_host()
        {
            CommonCache.Insert("a", 1, DateTime.MaxValue, TimeSpan.FromMinutes(5));
            // A second Insert on key "a" replaces the first, so Get returns 2 rather than 1.
            CommonCache.Insert("a", 2, DateTime.MaxValue, TimeSpan.FromMinutes(5));
            // "b" has an absolute expiry five minutes ahead and no sliding window, so it must
            // still be present when it is read a few lines later.
            CommonCache.Insert("b", "x", DateTime.Now.AddMinutes(5), TimeSpan.Zero);
            Assert.Equal(2, CommonCache.Get<int>("a"));
            CommonCache.Remove("a");
            Assert.Null(CommonCache.Get<object>("a"));
            Assert.Equal("x", CommonCache.Get<string>("b"));
            // Clear must remove "b" as well, and "a" is already gone by this point.
            CommonCache.Clear();
            Assert.Null(CommonCache.Get<string>("b"));
        }

        public class Item : EntityBase { public string Name; public int Qty; }
        public class Keyed : EntityBase
        {
            readonly Dictionary<string, object> _items;
            public Keyed(string name) { _items = new Dictionary<string, object> { { "Name", name } }; }
            /// <summary>
            /// Name is the only entry in Items, so two Keyed objects with the same name should be
            /// equal and hash alike.
            /// </summary>
            public override Dictionary<string, object> Items { get { return _items; } }
        }

        [Fact]
        public void Entities_equal_through_their_Items_are_one_key_in_a_hash_set()
        {
            // Three adds leave two elements because the two "a" objects count as one key.
            Assert.Equal(new[] { "a", "b" }, new HashSet<Keyed> { new Keyed("a"), new Keyed("a"), new Keyed("b") }.Select(k => k.Items["Name"]));
        }

        class Items : KeyedCollection<string, Item> { protected override string GetKeyForItem(Item i) { return i.Name; } }

        [Fact]
        public void KeyedCollection_UpdateItem_replaces_in_place_and_CreateDelimitedString_joins()
        {
            var items = new Items();
            items.AddRange(new[] { new Item { Name = "a" }, new Item { Name = "b" }, new Item { Name = "c" } });
            var b = new Item { Name = "b", Qty = 5 };
            // The item with key "b" is replaced at its own position: the order stays a, b, c and
            // index 1 now holds the new object.
            items.UpdateItem(b);
            Assert.Equal(new[] { "a", "b", "c" }, items.Select(x => x.Name));
            Assert.Same(b, items.ElementAt(1));
            Assert.Throws<KeyNotFoundException>(() => items.UpdateItem(new Item { Name = "z" }));
            // The default separator is a comma, and a null element becomes an empty field, which
            // gives "1,,3".
            Assert.Equal("1,,3", CollectionUtility.CreateDelimitedString(new object[] { 1, null, 3 }));
            Assert.Equal("", CollectionUtility.CreateDelimitedString(new int[0], ";"));
        }
    }
}
