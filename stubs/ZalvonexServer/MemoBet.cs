// Part of the Zalvonex stand-in server (see Server.cs): the MemoBet service, which answers a GET
// with the JSON array holding the slip of the code in the request.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;

namespace ZalvonexServer
{
    public class MemoBet
    {
        public const int BadCode = 1;
        private static readonly string[] Signs = { "1", "X", "2" };

        /// <summary>
        /// The code is the query value "code", or else the last segment of the path; it must be letters or
        /// digits, otherwise the slip carries only an error. With h the sum of the code's char codes the slip
        /// has 1 + h % 3 outcomes (1X2 bets on sign (h / 3 + i) % 3, odds 1.50 + 0.25 * ((h + 7i) % 10) for outcome i), a stake of
        /// 2 + h % 9 euros, and is a system (one group of n rows, each n-1 of the n outcomes) when it has more
        /// than one outcome and h is odd. The winning is the stake times the odds, summed over the rows of a system.
        /// </summary>
        public Reply Handle(HttpListenerRequest request)
        {
            string code = request.QueryString["code"] ?? request.Url.Segments.Last();
            if (!Regex.IsMatch(code, "^[A-Za-z0-9]+$"))
                return Json("[{\"error\":{\"code\":" + BadCode + ",\"description\":\"Codice MemoBet non valido\"}}]");

            int h = code.Sum(c => (int)c), n = 1 + h % 3;
            bool isSystem = n > 1 && h % 2 == 1;
            decimal amount = 2 + h % 9;
            DateTime start = DateTime.Today.AddDays(1).AddHours(15);
            var odds = Enumerable.Range(0, n).Select(i => 1.50m + 0.25m * ((h + 7 * i) % 10)).ToList();
            decimal winning = isSystem
                ? Enumerable.Range(0, n).Sum(row => amount / n * odds.Where((o, i) => i != row).Aggregate(1m, (p, o) => p * o))
                : amount * odds.Aggregate(1m, (p, o) => p * o);

            var outcomes = new List<string>();
            for (int i = 0; i < n; i++)
            {
                int ev = 1000 + h * (i + 1) % 9000;
                string sign = Signs[(h / 3 + i) % 3];
                outcomes.Add("{\"alias\":\"E" + ev + "\",\"schedule\":" + (100 + h % 900) + ",\"event\":" + ev
                    + ",\"eventDescription\":\"Casa " + ev + " - Ospite " + ev + "\",\"eventDate\":" + Date(start.AddHours(i))
                    + ",\"liveMinutes\":0,\"authorityBet\":3,\"authorityBetDescription\":\"1X2\",\"authorityOutcome\":\"" + sign
                    + "\",\"outcomeName\":\"" + sign + "\",\"odd\":" + Num(odds[i]) + ",\"handicap\":0,\"extraInfo\":\"\""
                    + ",\"isFixed\":false,\"isExpiredOutcome\":false}");
            }
            string systemInfo = isSystem
                ? "{\"groups\":[{\"rows\":" + n + ",\"amount\":" + Num(amount / n) + "}]}"
                : "null";
            return Json("[{\"error\":null,\"cart\":{\"code\":\"" + code + "\",\"parentCode\":\"\",\"isSystem\":" + (isSystem ? "true" : "false")
                + ",\"expiresOn\":" + Date(start) + ",\"amount\":" + Num(amount) + ",\"bonus\":0,\"winning\":" + Num(winning)
                + ",\"winningBonus\":0,\"note\":\"\",\"systemInfo\":" + systemInfo + ",\"platformInfo\":null},\"outcomes\":["
                + string.Join(",", outcomes) + "],\"expireson\":" + Date(start) + "}]");
        }

        private static string Num(decimal value)
        {
            return Math.Round(value, 2).ToString("0.00", CultureInfo.InvariantCulture);
        }

        private static string Date(DateTime value)
        {
            return "\"" + value.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture) + "\"";
        }

        private static Reply Json(string body)
        {
            return new Reply(200, "application/json; charset=utf-8", body);
        }
    }
}
