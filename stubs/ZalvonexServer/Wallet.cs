// Part of the Zalvonex stand-in server (see Server.cs): the wallet web API.
using System.Net;

namespace ZalvonexServer
{
    public class Wallet
    {
        public Reply Handle(HttpListenerRequest request, string body)
        {
            return new Reply(404, "text/plain", "not yet");
        }
    }
}
