// Part of the Zalvonex stand-in server (see Server.cs): the ticket check service
// (?tipo_file=dettaglio_ticket&ticket=...), answered at any path.
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace ZalvonexServer
{
    public class Tickets
    {
        public const int UnknownTicket = 1;

        /// <summary>
        /// Every well-formed code is a known ticket: "DF" (sport, PSQF) or "EC" (virtual, PSV), in any case,
        /// followed by letters or digits. Its details are computed from h, the sum of the upper-cased code's
        /// char codes: stake 100 * (1 + h % 20) cents, odds (150 + 25 * (h % 30)) / 100, potential win
        /// stake * odds, state vincente/perdente/aperto for h % 3 = 0/1/2. Any other code gets 404 with an errore.
        /// </summary>
        public Reply Handle(HttpListenerRequest request)
        {
            string ticket = request.QueryString["ticket"] ?? "";
            string code = ticket.ToUpperInvariant();
            if (!Regex.IsMatch(code, "^(DF|EC)[A-Z0-9]+$"))
                return new Reply(404, "text/xml; charset=utf-8", new XElement("errore",
                    new XElement("id", UnknownTicket), new XElement("descrizione", "Ticket sconosciuto: " + ticket)).ToString());
            int h = code.Sum(c => (int)c);
            int importo = 100 * (1 + h % 20), quota = 150 + 25 * (h % 30);
            return new Reply(200, "text/xml; charset=utf-8", new XElement("dettaglio_ticket",
                new XElement("ticket", ticket),
                new XElement("gioco", code.StartsWith("DF") ? "PSQF" : "PSV"),
                new XElement("importo", importo),
                new XElement("quota", (quota / 100m).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture)),
                new XElement("vincita_potenziale", importo * quota / 100),
                new XElement("stato", new[] { "vincente", "perdente", "aperto" }[h % 3])).ToString());
        }
    }
}
