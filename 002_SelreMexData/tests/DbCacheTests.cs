/*
 * Unit tests for the DbCache family. They check lookup by codes, refusal of repeated codes at each
 * level, the sort order each collection keeps, and lookup by live flag in the Zalvonex types. They
 * also check that SizeRawBytes grows with content. A shared helper fills any DbCache so that one
 * size test can run on both cache types.
 */
using System;
using SelreMex.Data;
using SelreMex.Data.Zalvonex;
using SelreMex.Data.Zalvonex.Db;
using SelreMex.Util;
using Xunit;

namespace SelreMexData.Tests
{
    public class DbCacheTests
    {
        /// <summary>
        /// Event 1-10 gets bets 5-0 and 5-1, and only 5-1 holds an outcome, code 2 at quota 190.
        /// Event 2-20 stays empty.
        /// </summary>
        private static DbCache Filled(DbCache cache)
        {
            var avvenimento = new Avvenimento(1, 10);
            var scommessa = new Scommessa(5, 1);
            scommessa.Add(new Esito(2) { Quota = 190 });
            avvenimento.Add(new Scommessa(5, 0));
            avvenimento.Add(scommessa);
            cache.Add(avvenimento);
            cache.Add(new Avvenimento(2, 20));
            return cache;
        }

        [Fact]
        public void FindsEventsBetsAndOutcomesByCodeAndSkipsEqualOnes()
        {
            DbCache cache = Filled(new DbCache());

            Assert.True(cache.Contains(2, 20));
            Assert.False(cache.Contains(1, 20));
            Assert.Null(cache[9, 9]);
            var avvenimento = (Avvenimento)cache[1, 10];
            // With the second code left out, 5-0 is expected here: it is the bet listed first for
            // code 5 in the ordering the next test checks.
            Assert.Equal("5-0", avvenimento[5].ToString());
            Assert.Equal(190, avvenimento[5, 1][2].Quota);
            Assert.False(avvenimento.Contains(5, 2));
            Assert.False(avvenimento[5, 1].Contains(1));

            // Each Add below repeats codes already held, so all three must return false. The
            // counts and the stored quota 190 must stay unchanged, even though the repeated
            // outcome carries 999.
            Assert.False(cache.Add(new Avvenimento(1, 10)));
            Assert.False(avvenimento.Add(new Scommessa(5, 1)));
            Assert.False(((Scommessa)avvenimento[5, 1]).Add(new Esito(2) { Quota = 999 }));
            Assert.Equal(new[] { 2, 2, 1 }, new[] { cache.Count, avvenimento.Count, avvenimento[5, 1].Count });
            Assert.Equal(190, avvenimento[5, 1][2].Quota);
        }

        [Fact]
        public void OrdersSchedulesAndBetCodesDescending()
        {
            // Each collection is filled out of order so the expected strings pin down its sort.
            // Events and plain bets run first code descending, then second ascending. Zalvonex
            // bets put 2-1 before 2-0 and the plain 2-0 before the live one.
            var cache = new DbCache { new Avvenimento(3, 1), new Avvenimento(5, 2), new Avvenimento(5, 1) };
            var avvenimento = new Avvenimento(1, 1) { new Scommessa(1, 0), new Scommessa(2, 1), new Scommessa(2, 0) };
            var zalvonex = new AvvenimentoZalvonex(1, 1) { new ScommessaZalvonex(2, 0, true), new ScommessaZalvonex(2, 1, false), new ScommessaZalvonex(2, 0, false) };

            Assert.Equal("5-1 5-2 3-1", string.Join(" ", cache));
            Assert.Equal("2-0 2-1 1-0", string.Join(" ", avvenimento));
            Assert.Equal("2-1- 2-0- 2-0-Live", string.Join(" ", zalvonex));
        }

        [Fact]
        public void FindsZalvonexBetWithAndWithoutLiveFlag()
        {
            var cache = new DbCacheZalvonex();
            var avvenimento = new AvvenimentoZalvonex(1, 10) { new ScommessaZalvonex(7, 0, true), new ScommessaZalvonex(7, 0, false) };
            avvenimento[7, 0, true].Add(new EsitoZalvonex(1) { Stato = 2 });
            cache.Add(avvenimento);

            var found = (IAvvenimentoZalvonex)cache[1, 10];
            Assert.Equal(2, found.Count);
            Assert.False(found[7].IsLive);
            Assert.True(found[7, null, true].IsLive);
            Assert.False(found[7, 0, false].IsLive);
            Assert.Equal(2, ((IEsitoZalvonex)found[7, 0, true][1]).Stato);
            Assert.True(found.Contains(7, null, true));
            Assert.False(found.Contains(7, 1, false));
        }

        [Fact]
        public void ZalvonexEventWithPlainBetFindsItOnlyWithoutLiveFlag()
        {
            // A plain Scommessa inside a Zalvonex event counts for Contains, yet the indexer gives
            // null for it, and a lookup with a live flag throws.
            var avvenimento = new AvvenimentoZalvonex(1, 10) { new Scommessa(7, 0) };

            Assert.True(avvenimento.Contains(7));
            Assert.Null(avvenimento[7]);
            Assert.Throws<InvalidCastException>(() => avvenimento.Contains(7, null, true));
        }

        [Theory]
        [InlineData(typeof(DbCache))]
        [InlineData(typeof(DbCacheZalvonex))]
        public void SizeRawBytesGrowsWithTheCache(Type type)
        {
            // The instance is created through Activator so one theory covers both cache types; the
            // empty size is the baseline the filled cache must exceed.
            long empty = ((DbCache)Activator.CreateInstance(type)).SizeRawBytes();

            Assert.True(Filled((DbCache)Activator.CreateInstance(type)).SizeRawBytes() > empty);
            // SizeRawBytes is an extension method, so it can be called on a null reference, and
            // there it must report 0.
            Assert.Equal(0, ((object)null).SizeRawBytes());
        }
    }
}
