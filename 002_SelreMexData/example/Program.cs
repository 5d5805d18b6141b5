/*
 * Demonstrates the Zalvonex cache end to end: one event carries a plain and a live version of bet
 * 3, with two outcomes on the plain one. The cache is then queried by event codes, bet code, live
 * flag and outcome code. Along the way it prints the result of a repeated Add, a check for a
 * missing event and the raw size.
 */
using System;
using SelreMex.Data;
using SelreMex.Data.Zalvonex;
using SelreMex.Data.Zalvonex.Db;
using SelreMex.Util;

namespace SelreMexData.Example
{
    /// <summary>
    /// Builds a small cache of one event with a plain and a live bet, then prints a few lookups.
    /// </summary>
    class Program
    {
        static void Main(string[] args)
        {
            var avvenimento = new AvvenimentoZalvonex(1200, 45) { Descrizione = "Roma - Lazio" };
            var scommessa = new ScommessaZalvonex(3, 0, false) { Descrizione = "1X2" };
            scommessa.Add(new EsitoZalvonex(1) { Quota = 210 });
            scommessa.Add(new EsitoZalvonex(2) { Quota = 330 });
            avvenimento.Add(scommessa);
            // This bet has the same codes 3 and 0 as the plain bet and differs only in its live
            // flag; it holds no outcomes.
            avvenimento.Add(new ScommessaZalvonex(3, 0, true) { Descrizione = "1X2 live" });

            var cache = new DbCacheZalvonex();
            cache.Add(avvenimento);
            // This prints what Add returns for a second event with codes already in the cache.
            Console.WriteLine("Second event 1200-45 added: {0}", cache.Add(new AvvenimentoZalvonex(1200, 45)));

            var found = (AvvenimentoZalvonex)cache[1200, 45];
            Console.WriteLine("Event 1200-45: {0}, {1} bets", found.Descrizione, found.Count);
            Console.WriteLine("Bet 3: {0}", found[3].Descrizione);
            // A null second code with the live flag true selects the live bet, while found[3] on
            // the line above is expected to give the plain one.
            Console.WriteLine("Live bet 3: {0}", found[3, null, true].Descrizione);
            Console.WriteLine("Outcome 2 of bet 3: quota {0}", found[3][2].Quota);
            Console.WriteLine("Event 1200-46 in cache: {0}", cache.Contains(1200, 46));
            Console.WriteLine("Cache size: {0} bytes", cache.SizeRawBytes());
        }
    }
}
