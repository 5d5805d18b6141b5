// Stand-in for the Zalvonex wallet web services (AccountService.svc and AccountAdminService.svc), part of
// the stand-in server (see Server.cs): JSON requests posted to {base}<Service>.svc/<Request>, in-memory
// vouchers with their balances, reservations and tickets; faults come back as HTTP 500 with Fault XML.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Xml.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ZalvonexServer
{
    public class Wallet
    {
        // Enums travel as numbers, as Newtonsoft writes them without a StringEnumConverter; names are read too.
        public enum EntityState { Active = 1, Suspended = 2, Revoked = 3 }
        public enum EntityStateOperation { Suspend = 1, Activate = 2 }
        public enum TicketStateForEntity { Open = 1, Closed = 2, Cancelled = 3 }

        public class Ticket
        {
            public string TicketId { get; set; }
            public string AuthorityTicketId { get; set; }
            public decimal Amount { get; set; }
            public DateTime CreatedOn { get; set; }
            public TicketStateForEntity State { get; set; }
        }

        /// <summary>A voucher; amounts are in the units the client sends (its cents / 100).</summary>
        public class Voucher
        {
            public string Code { get; set; }
            public EntityState State { get; set; } = EntityState.Active;
            public decimal InitialAmount { get; set; }
            public decimal InitialBonusAmount { get; set; }
            public decimal RealBalance { get; set; }
            public decimal WithdrawedAmount { get; set; }
            public DateTime CreatedOn { get; set; }
            public DateTime LastUpdateBalance { get; set; }
            public DateTime? ValidFrom { get; set; }
            public DateTime? ExpiresOn { get; set; }
            /// <summary>Open reservations: client transaction id to amount.</summary>
            public Dictionary<string, decimal> Reservations { get; } = new Dictionary<string, decimal>();
            public List<Ticket> Tickets { get; } = new List<Ticket>();
            public decimal AvailableBalance { get { return RealBalance - Reservations.Values.Sum(); } }
        }

        /// <summary>A service fault: Type names the Detail element (AuthorizationDenied, ItemNotFound ...).</summary>
        private class Fault : Exception
        {
            public readonly string Type;
            public Fault(string type, string message) : base(message) { Type = type; }
        }

        private static readonly Dictionary<string, string> services = new Dictionary<string, string>
        {
            { "CreateVoucher", "AccountService" }, { "GetVoucherDetails", "AccountService" },
            { "GetVoucherFromTicket", "AccountService" }, { "RevokeVoucher", "AccountService" },
            { "RevokeVoucherAndCreateNewVoucher", "AccountService" }, { "MakeReserve", "AccountService" },
            { "MakeCommit", "AccountService" }, { "MakeRollback", "AccountService" },
            { "UpdateTicketsState", "AccountService" }, { "CancelTickets", "AccountService" },
            { "GetVouchers", "AccountAdminService" }, { "ChangeVoucherState", "AccountAdminService" },
        };

        private static readonly JsonSerializerSettings settings = new JsonSerializerSettings { DateFormatHandling = DateFormatHandling.MicrosoftDateFormat };
        private static readonly XNamespace ns = "http://schemas.microsoft.com/ws/2005/05/envelope/none";

        private readonly Dictionary<string, Voucher> vouchers = new Dictionary<string, Voucher>();
        private readonly object sync = new object();
        private long lastCode = 4000000000000000;

        /// <summary>The key a request's context.authorizationkey must carry.</summary>
        public string AuthorizationKey { get; set; } = "wallet-key";

        /// <summary>The voucher with this code, or null.</summary>
        public Voucher Find(string code)
        {
            lock (sync)
            {
                Voucher voucher;
                vouchers.TryGetValue(code ?? "", out voucher);
                return voucher;
            }
        }

        public Reply Handle(HttpListenerRequest request, string body)
        {
            string[] parts = request.Url.AbsolutePath.Split('/');
            string name = parts[parts.Length - 1];
            string service;
            if (request.HttpMethod != "POST" || parts.Length < 2 || !services.TryGetValue(name, out service) || parts[parts.Length - 2] != service + ".svc")
                return new Reply(404, "text/plain", "Endpoint not found");
            try
            {
                JObject req;
                try { req = JObject.Parse(body); }
                catch (JsonException e) { throw new Fault("InvalidArgument", e.Message); }
                lock (sync)
                {
                    if ((string)req.SelectToken("context.authorizationkey") != AuthorizationKey)
                        throw new Fault("AuthorizationDenied", "Authorization key not valid");
                    return new Reply(200, "application/json; charset=utf-8", JsonConvert.SerializeObject(Answer(name, req), settings));
                }
            }
            catch (Fault fault)
            {
                return new Reply(500, "text/xml; charset=utf-8", FaultXml(fault));
            }
        }

        private JObject Answer(string name, JObject req)
        {
            switch (name)
            {
                case "CreateVoucher":
                    return new JObject { { "voucher", Json(Create(Positive(req["amount"]), (decimal?)req["bonusamount"] ?? 0, (DateTime?)req["validfrom"], (DateTime?)req["expireson"])) } };
                case "GetVouchers":
                    return GetVouchers(req);
                case "GetVoucherDetails":
                    return new JObject { { "voucher", Json(Get(req["vouchercode"])) } };
                case "GetVoucherFromTicket":
                    string ticketId = (string)req["ticketid"];
                    Voucher owner = vouchers.Values.FirstOrDefault(v => v.Tickets.Any(t => t.TicketId == ticketId));
                    if (owner == null)
                        throw new Fault("ItemNotFound", "Ticket " + ticketId + " not found");
                    return new JObject { { "voucher", Json(owner) } };
                case "ChangeVoucherState":
                    return ChangeState(Get(req["vouchercode"]), Parse<EntityStateOperation>(req["stateoperation"], "stateoperation"));
                case "RevokeVoucher":
                    return Revoke(Get(req["vouchercode"]));
                case "RevokeVoucherAndCreateNewVoucher":
                    Voucher old = Get(req["vouchercode"]);
                    JObject closed = Revoke(old);
                    Voucher renewed = Create((decimal)closed["transaction"]["amount"], 0, DateTime.Now, old.ExpiresOn);
                    return new JObject { { "closedvoucherresponse", closed }, { "newvoucher", Json(renewed) } };
                case "MakeReserve":
                    return Reserve(req["transaction"]);
                case "MakeCommit":
                    return Commit(req["transaction"]);
                case "MakeRollback":
                    return Rollback(req["transaction"]);
                case "UpdateTicketsState":
                    return UpdateTickets(req);
                default: // CancelTickets
                    return CancelTickets(req);
            }
        }

        private Voucher Create(decimal amount, decimal bonus, DateTime? validFrom, DateTime? expiresOn)
        {
            var voucher = new Voucher
            {
                Code = (++lastCode).ToString(),
                InitialAmount = amount,
                InitialBonusAmount = bonus,
                RealBalance = amount + bonus,
                CreatedOn = DateTime.Now,
                LastUpdateBalance = DateTime.Now,
                ValidFrom = validFrom,
                ExpiresOn = expiresOn,
            };
            vouchers.Add(voucher.Code, voucher);
            return voucher;
        }

        /// <summary>Vouchers created between createdfrom and createdto, in the given state if one is sent.</summary>
        private JObject GetVouchers(JObject req)
        {
            var from = (DateTime)req["createdfrom"];
            var to = (DateTime)req["createdto"];
            EntityState? state = null;
            if (req["state"] != null && req["state"].Type != JTokenType.Null)
                state = Parse<EntityState>(req["state"], "state");
            var list = vouchers.Values.Where(v => v.CreatedOn >= from && v.CreatedOn <= to && (state == null || v.State == state));
            return new JObject { { "vouchers", new JArray(list.Select(Json)) } };
        }

        /// <summary>Suspend: Active to Suspended; Activate: Suspended to Active.</summary>
        private JObject ChangeState(Voucher voucher, EntityStateOperation operation)
        {
            EntityState from = operation == EntityStateOperation.Suspend ? EntityState.Active : EntityState.Suspended;
            if (voucher.State != from)
                throw new Fault("InvalidOperation", "Voucher " + voucher.Code + " is " + voucher.State);
            voucher.State = operation == EntityStateOperation.Suspend ? EntityState.Suspended : EntityState.Active;
            return new JObject { { "voucher", Json(voucher) } };
        }

        /// <summary>Closes the voucher and pays out its real balance, which shows as the withdrawed amount.</summary>
        private JObject Revoke(Voucher voucher)
        {
            if (voucher.State == EntityState.Revoked)
                throw new Fault("InvalidOperation", "Voucher " + voucher.Code + " is already revoked");
            if (voucher.Reservations.Count > 0)
                throw new Fault("InvalidOperation", "Voucher " + voucher.Code + " has open reservations");
            decimal paid = voucher.RealBalance;
            voucher.WithdrawedAmount += paid;
            voucher.RealBalance = 0;
            voucher.State = EntityState.Revoked;
            voucher.LastUpdateBalance = DateTime.Now;
            return new JObject { { "voucher", Json(voucher) }, { "transaction", Transaction(voucher, Guid.NewGuid().ToString("N"), paid) } };
        }

        private JObject Reserve(JToken transaction)
        {
            Voucher voucher = Get(Field(transaction, "entitycode"));
            string id = TransactionId(transaction);
            decimal amount = Positive(transaction["amount"]);
            if (voucher.State != EntityState.Active)
                throw new Fault("InvalidOperation", "Voucher " + voucher.Code + " is " + voucher.State);
            if (voucher.Reservations.ContainsKey(id))
                throw new Fault("InvalidOperation", "Transaction " + id + " already reserved");
            if (amount > voucher.AvailableBalance)
                throw new Fault("InvalidBalance", "Available balance " + voucher.AvailableBalance + " is less than " + amount);
            voucher.Reservations.Add(id, amount);
            voucher.LastUpdateBalance = DateTime.Now;
            return Transaction(voucher, id, amount);
        }

        /// <summary>Takes up to the reserved amount from the real balance, frees the rest, records the ticket.</summary>
        private JObject Commit(JToken transaction)
        {
            Voucher voucher = Get(Field(transaction, "entitycode"));
            string id = TransactionId(transaction);
            decimal amount = Positive(transaction["amount"]);
            decimal reserved = Reservation(voucher, id);
            if (amount > reserved)
                throw new Fault("InvalidArgument", "Amount " + amount + " exceeds the reserved " + reserved);
            JToken ticket = transaction["ticketdetails"];
            string ticketId = ticket == null || ticket.Type == JTokenType.Null ? null : (string)ticket["ticketid"];
            if (string.IsNullOrEmpty(ticketId))
                throw new Fault("InvalidArgument", "ticketdetails.ticketid is missing");
            voucher.Reservations.Remove(id);
            voucher.RealBalance -= amount;
            voucher.LastUpdateBalance = DateTime.Now;
            voucher.Tickets.Add(new Ticket { TicketId = ticketId, AuthorityTicketId = (string)ticket["authorityticketid"], Amount = amount, CreatedOn = DateTime.Now, State = TicketStateForEntity.Open });
            return Transaction(voucher, id, amount);
        }

        private JObject Rollback(JToken transaction)
        {
            Voucher voucher = Get(Field(transaction, "entitycode"));
            string id = TransactionId(transaction);
            decimal reserved = Reservation(voucher, id);
            voucher.Reservations.Remove(id);
            voucher.LastUpdateBalance = DateTime.Now;
            return Transaction(voucher, id, reserved);
        }

        /// <summary>Gives the voucher's listed tickets the new state; tickets it does not hold are left out of updatedtickets.</summary>
        private JObject UpdateTickets(JObject req)
        {
            Voucher voucher = Get(req["entitycode"]);
            var state = Parse<TicketStateForEntity>(req["newticketstate"], "newticketstate");
            var updated = new JArray();
            foreach (JToken sent in req["tickets"] ?? new JArray())
            {
                Ticket ticket = voucher.Tickets.FirstOrDefault(t => t.TicketId == (string)sent["ticketid"]);
                if (ticket == null)
                    continue;
                ticket.State = state;
                updated.Add(new JObject { { "ticketid", ticket.TicketId }, { "authorityticketid", ticket.AuthorityTicketId } });
            }
            return new JObject { { "voucher", Json(voucher) }, { "updatedtickets", updated } };
        }

        /// <summary>Cancels open tickets and gives their amounts back to the voucher; all or none.</summary>
        private JObject CancelTickets(JObject req)
        {
            Voucher voucher = Get(req["entitycode"]);
            var tickets = new List<Ticket>();
            foreach (JToken sent in req["tickets"] ?? new JArray())
            {
                string id = (string)sent["ticketid"];
                Ticket ticket = voucher.Tickets.FirstOrDefault(t => t.TicketId == id);
                if (ticket == null)
                    throw new Fault("ItemNotFound", "Ticket " + id + " not found on voucher " + voucher.Code);
                if (ticket.State != TicketStateForEntity.Open)
                    throw new Fault("InvalidOperation", "Ticket " + id + " is " + ticket.State);
                if (!tickets.Contains(ticket))
                    tickets.Add(ticket);
            }
            foreach (Ticket ticket in tickets)
            {
                ticket.State = TicketStateForEntity.Cancelled;
                voucher.RealBalance += ticket.Amount;
            }
            if (tickets.Count > 0)
                voucher.LastUpdateBalance = DateTime.Now;
            return new JObject { { "voucher", Json(voucher) } };
        }

        private Voucher Get(JToken code)
        {
            Voucher voucher;
            if (code == null || code.Type == JTokenType.Null || !vouchers.TryGetValue((string)code, out voucher))
                throw new Fault("ItemNotFound", "Voucher " + code + " not found");
            return voucher;
        }

        private static decimal Reservation(Voucher voucher, string id)
        {
            decimal reserved;
            if (!voucher.Reservations.TryGetValue(id, out reserved))
                throw new Fault("ItemNotFound", "No reservation " + id + " on voucher " + voucher.Code);
            return reserved;
        }

        private static JToken Field(JToken transaction, string name)
        {
            if (transaction == null || transaction.Type != JTokenType.Object)
                throw new Fault("InvalidArgument", "transaction is missing");
            return transaction[name];
        }

        private static string TransactionId(JToken transaction)
        {
            string id = (string)transaction["clienttransactionid"];
            if (string.IsNullOrEmpty(id))
                throw new Fault("InvalidArgument", "clienttransactionid is missing");
            return id;
        }

        private static decimal Positive(JToken amount)
        {
            var value = (decimal?)amount;
            if (value == null || value <= 0)
                throw new Fault("InvalidArgument", "amount must be greater than 0");
            return value.Value;
        }

        private static T Parse<T>(JToken token, string name) where T : struct
        {
            T value;
            if (token == null || token.Type == JTokenType.Null || !Enum.TryParse((string)token, true, out value) || !Enum.IsDefined(typeof(T), value))
                throw new Fault("InvalidArgument", name + " " + token + " is not valid");
            return value;
        }

        private static JObject Json(Voucher voucher)
        {
            return new JObject
            {
                { "code", voucher.Code },
                { "state", (int)voucher.State },
                { "createdon", voucher.CreatedOn },
                { "validfrom", voucher.ValidFrom },
                { "expireson", voucher.ExpiresOn },
                { "initialamount", voucher.InitialAmount },
                { "initialbonusamount", voucher.InitialBonusAmount },
                { "balance", Balance(voucher) },
                { "ticketdetails", new JArray(voucher.Tickets.Select(t => new JObject
                    {
                        { "ticketid", t.TicketId },
                        { "authorityticketid", t.AuthorityTicketId },
                        { "amount", t.Amount },
                        { "createdon", t.CreatedOn },
                        { "state", (int)t.State },
                    })) },
            };
        }

        private static JObject Balance(Voucher voucher)
        {
            return new JObject
            {
                { "realbalance", voucher.RealBalance },
                { "availablebalance", voucher.AvailableBalance },
                { "withdrawedamount", voucher.WithdrawedAmount },
                { "lastupdatebalance", voucher.LastUpdateBalance },
            };
        }

        private static JObject Transaction(Voucher voucher, string id, decimal amount)
        {
            return new JObject
            {
                { "amount", amount },
                { "clienttransactionid", id },
                { "entitycode", voucher.Code },
                { "currentbalance", Balance(voucher) },
            };
        }

        /// <summary>The fault body: Fault/Code, Reason/Text and Detail/{Type} with ErrorCode, ErrorDescription and Id.</summary>
        private static string FaultXml(Fault fault)
        {
            return new XElement(ns + "Fault",
                new XElement(ns + "Code", new XElement(ns + "Value", "Sender")),
                new XElement(ns + "Reason", new XElement(ns + "Text", new XAttribute(XNamespace.Xml + "lang", "en-US"), fault.Message)),
                new XElement(ns + "Detail",
                    new XElement(ns + fault.Type,
                        new XElement(ns + "ErrorCode", fault.Type),
                        new XElement(ns + "ErrorDescription", fault.Message),
                        new XElement(ns + "Id", Guid.NewGuid())))).ToString(SaveOptions.DisableFormatting);
        }
    }
}
