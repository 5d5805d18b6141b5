// Part of the Zalvonex stand-in server (see Server.cs): the self-service till service
// (zone list, till list of a zone, till initialization), also reachable under /test/.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Net;
using System.Xml.Linq;

namespace ZalvonexServer
{
    public class Zone
    {
        public int Id;
        public int Numero;
        public string Descrizione;
    }

    public class Till
    {
        public string IdClientFisico;
        public int IdTag;
        public string Ip;
        public int IdZona;
        public bool Abilitata = true;
        public bool Occupata;
        /// <summary>Prepaid amount in cents the till was initialized with.</summary>
        public int Importo;
    }

    public class Tills
    {
        public const int Initialized = 1024, UnknownTill = 1025, DisabledTill = 1026, BusyTill = 1027;
        public const int BadParameter = 1, UnknownZone = 2, UnknownRequest = 3;

        /// <summary>Zones and tills the service holds (CF03 disabled, CF04 busy); tests may add, change or read them.</summary>
        public List<Zone> Zones { get; } = new List<Zone>
        {
            new Zone { Id = 10, Numero = 1, Descrizione = "Sala principale" },
            new Zone { Id = 20, Numero = 2, Descrizione = "Sala giochi" },
            new Zone { Id = 30, Numero = 3, Descrizione = "Ingresso" },
        };

        public List<Till> All { get; } = new List<Till>
        {
            new Till { IdClientFisico = "CF01", IdTag = 1, Ip = "10.1.0.11", IdZona = 10 },
            new Till { IdClientFisico = "CF02", IdTag = 2, Ip = "10.1.0.12", IdZona = 10 },
            new Till { IdClientFisico = "CF03", IdTag = 3, Ip = "10.1.0.13", IdZona = 10, Abilitata = false },
            new Till { IdClientFisico = "CF04", IdTag = 4, Ip = "10.1.0.21", IdZona = 20, Occupata = true, Importo = 500 },
        };

        public Reply Handle(HttpListenerRequest request)
        {
            string path = request.Url.AbsolutePath;
            if (path.StartsWith("/test/", StringComparison.OrdinalIgnoreCase))
                path = path.Substring(5);
            var q = request.QueryString;
            lock (this)
            {
                if (path.Equals("/cassaself/leggi_casse_selfXML.asp", StringComparison.OrdinalIgnoreCase))
                    return Read(q["tipo_file"], q);
                if (path.Equals("/cassaself/cassa_self_inizializza.asp", StringComparison.OrdinalIgnoreCase))
                    return Initialize(q);
            }
            return new Reply(404, "text/plain", "Not found: " + request.Url.AbsolutePath);
        }

        private Reply Read(string tipoFile, NameValueCollection q)
        {
            int idZona;
            string bad = Missing(q, "cn", "pvend");
            if (bad != null) return Error(BadParameter, "Parametro mancante o non valido: " + bad);
            if (tipoFile == "elenco_zone")
                return Xml(new XElement("elenco_zone", Zones.Select(z => new XElement("zona",
                    new XElement("id_zona", z.Id),
                    new XElement("num_zona", z.Numero),
                    new XElement("descrizione", z.Descrizione),
                    new XElement("numero_casse", All.Count(t => t.IdZona == z.Id))))));
            if (tipoFile != "elenco_casse_zona")
                return Error(UnknownRequest, "tipo_file non gestito: " + tipoFile);
            if (!int.TryParse(q["id_zona"], out idZona))
                return Error(BadParameter, "Parametro mancante o non valido: id_zona");
            if (!Zones.Any(z => z.Id == idZona))
                return Error(UnknownZone, "Zona sconosciuta: " + idZona);
            return Xml(new XElement("elenco_casse_zona", All.Where(t => t.IdZona == idZona).Select(t => new XElement("cassa",
                new XElement("id_client_fisico", t.IdClientFisico),
                new XElement("id_tag", t.IdTag),
                new XElement("ip", t.Ip),
                new XElement("cassa_abilitata", t.Abilitata ? 1 : 0),
                new XElement("cassa_occupata", t.Occupata ? 1 : 0)))));
        }

        /// <summary>The till is found by id_client_fisico and id_tag; a free, enabled one takes the prepaid amount and becomes busy.</summary>
        private Reply Initialize(NameValueCollection q)
        {
            string bad = Missing(q, "cn", "pvend", "id_tag", "prepagato");
            if (bad != null) return Error(BadParameter, "Parametro mancante o non valido: " + bad);
            int idTag = int.Parse(q["id_tag"]), importo = int.Parse(q["prepagato"]);
            if (importo < 1) return Error(BadParameter, "Parametro mancante o non valido: prepagato");
            Till till = All.FirstOrDefault(t => t.IdTag == idTag && t.IdClientFisico == q["id_client_fisico"]);
            if (till == null) return Esito("esito", UnknownTill, "Cassa sconosciuta");
            if (!till.Abilitata) return Esito("esito", DisabledTill, "Cassa non abilitata");
            if (till.Occupata) return Esito("esito", BusyTill, "Cassa occupata");
            till.Occupata = true;
            till.Importo = importo;
            return Esito("esito", Initialized, "Cassa inizializzata");
        }

        /// <summary>The first of the names whose value is missing or not an integer, or null.</summary>
        private static string Missing(NameValueCollection q, params string[] names)
        {
            int unused;
            return names.FirstOrDefault(n => !int.TryParse(q[n], out unused));
        }

        private static Reply Error(int id, string descrizione)
        {
            return Esito("errore", id, descrizione);
        }

        private static Reply Esito(string root, int id, string descrizione)
        {
            return Xml(new XElement(root, new XElement("id", id), new XElement("descrizione", descrizione)));
        }

        private static Reply Xml(XElement root)
        {
            return new Reply(200, "text/xml; charset=utf-8", root.ToString());
        }
    }
}
