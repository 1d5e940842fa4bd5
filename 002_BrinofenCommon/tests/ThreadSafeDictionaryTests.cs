/*
 * Checks ThreadSafeDictionary's merging and removal, and ThreadSafeDictionary2's restrictions.
 * Counter implements IAggregatable, so MergeSafe sums into the value already held, while plain int
 * values are replaced.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using Xunit;

namespace Brinofen.Common.Tests
{
    public class ThreadSafeDictionaryTests
    {
        public class Counter : IAggregatable<Counter>
        {
            public int N;
            public void Sum(Counter a) { N += a.N; }
        }

        [Fact]
        public void MergeSafe_adds_concurrent_values_into_the_one_held()
        {
            using (var d = new ThreadSafeDictionary<string, Counter>())
            {
                // 1000 parallel merges are split by parity, so each key reaches 500 only if no
                // merge is lost.
                Parallel.For(0, 1000, i => d.MergeSafe(i % 2 == 0 ? "even" : "odd", new Counter { N = 1 }));
                Assert.Equal(500, d["even"].N);
                Assert.Equal(500, d["odd"].N);
            }
        }

        [Fact]
        public void MergeSafe_replaces_plain_values_and_enumeration_works_on_a_copy()
        {
            using (var d = new ThreadSafeDictionary<string, int>())
            {
                d.MergeSafe("k", 1);
                d.MergeSafe("k", 2);
                d.Add("j", 3);
                Assert.Equal(2, d["k"]);
                // Removing keys inside the foreach must not break the enumeration.
                foreach (var pair in d) d.Remove(pair.Key);
                Assert.Empty(d);
                // Removing a key that is already gone must not throw.
                d.RemoveSafe("k");
            }
        }

        [Fact]
        public void ThreadSafeDictionary2_refuses_enumeration_and_removes_a_key_once()
        {
            var d = new ThreadSafeDictionary2<string, int> { { "a", 1 }, { "b", 2 } };
            // Enumerating the dictionary itself throws NotSupportedException, while Keys and
            // Values remain usable.
            Assert.Throws<NotSupportedException>(() => d.First());
            foreach (var key in d.Keys) d[key] += 10;
            Assert.Equal(new[] { 11, 12 }, d.Values.OrderBy(v => v));
            Assert.True(d.TryRemoveSafe("a"));
            Assert.False(d.TryRemoveSafe("a"));
            // RemoveSafe on a missing key is accepted, leaving the single key "b".
            d.RemoveSafe("a");
            Assert.Single(d.Keys);
        }
    }
}
