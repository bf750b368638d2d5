using System;
using RallaVik.DMF.Cache;
using Xunit;

namespace DMF.Tests.Cache
{
    public class CacheBaseTests
    {
        private sealed class TestCache : CacheBase { }

        [Fact]
        public void AddOrGetExisting_MemoizesUntilInvalidated()
        {
            using (var cache = new TestCache())
            {
                int calls = 0;
                Func<int> factory = () => ++calls;

                Assert.Equal(1, cache.AddOrGetExisting("k", factory));
                Assert.Equal(1, cache.AddOrGetExisting("k", factory));
                Assert.Equal(1, calls);

                cache.Invalidate();
                Assert.False(cache.TryGetValue<int>("k", out _));
                Assert.Equal(2, cache.AddOrGetExisting("k", factory));
            }
        }

        [Fact]
        public void InstancesDoNotShareEntries_AndAFailedFactoryIsRetried()
        {
            using (var first = new TestCache())
            using (var second = new TestCache())
            {
                first.Set("k", "one");
                Assert.Equal("one", first.Get<string>("k"));
                Assert.False(second.TryGetValue<string>("k", out _));

                Assert.Throws<InvalidOperationException>(() => second.AddOrGetExisting<string>("k", () => throw new InvalidOperationException()));
                Assert.Equal("two", second.AddOrGetExisting("k", () => "two"));
            }
        }
    }
}
