// Part of the Zalvonex stand-in server (see Server.cs).
using System.Net;

namespace ZalvonexServer
{
    public class MemoBet
    {
        public Reply Handle(HttpListenerRequest request)
        {
            return new Reply(404, "text/plain", "not yet");
        }
    }
}
