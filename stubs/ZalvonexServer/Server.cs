// Stand-in for the Zalvonex web services (self-service tills, ticket check, MemoBet, wallet):
// a small HttpListener server on 127.0.0.1 with in-memory state, for tests and local runs.
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;

namespace ZalvonexServer
{
    /// <summary>One answer: HTTP status, content type and body.</summary>
    public class Reply
    {
        public int Status = 200;
        public string ContentType = "text/xml; charset=utf-8";
        public string Body = "";

        public Reply(int status, string contentType, string body)
        {
            Status = status;
            ContentType = contentType;
            Body = body;
        }
    }

    public class Server : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private Thread loop;

        public Tills Tills { get; } = new Tills();
        public Tickets Tickets { get; } = new Tickets();
        public MemoBet MemoBet { get; } = new MemoBet();
        public Wallet Wallet { get; } = new Wallet();

        public int Port { get; private set; }
        public string BaseAddress { get { return "http://127.0.0.1:" + Port + "/"; } }

        public void Start(int port)
        {
            Port = port;
            listener.Prefixes.Add(BaseAddress);
            listener.Start();
            loop = new Thread(Serve) { IsBackground = true };
            loop.Start();
        }

        private void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = listener.GetContext(); }
                catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(_ => Answer(ctx));
            }
        }

        private void Answer(HttpListenerContext ctx)
        {
            Reply reply;
            try
            {
                string body;
                using (var reader = new StreamReader(ctx.Request.InputStream, Encoding.UTF8))
                    body = reader.ReadToEnd();
                reply = Dispatch(ctx.Request, body);
            }
            catch (Exception e)
            {
                reply = new Reply(500, "text/plain", e.Message);
            }
            var bytes = Encoding.UTF8.GetBytes(reply.Body);
            ctx.Response.StatusCode = reply.Status;
            ctx.Response.ContentType = reply.ContentType;
            ctx.Response.ContentLength64 = bytes.Length;
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
            ctx.Response.Close();
        }

        /// <summary>Sends each request to the service its path or query names.</summary>
        private Reply Dispatch(HttpListenerRequest request, string body)
        {
            string path = request.Url.AbsolutePath;
            if (path.Contains(".svc/"))
                return Wallet.Handle(request, body);
            if (path.Contains("/cassaself/"))
                return Tills.Handle(request);
            if (request.QueryString["tipo_file"] == "dettaglio_ticket")
                return Tickets.Handle(request);
            return MemoBet.Handle(request);
        }

        public void Dispose()
        {
            listener.Close();
        }

        public static void Main(string[] args)
        {
            using (var server = new Server())
            {
                server.Start(args.Length > 0 ? int.Parse(args[0]) : 8085);
                Console.WriteLine("Zalvonex stand-in listening on " + server.BaseAddress + " - Enter stops it");
                Console.ReadLine();
            }
        }
    }
}
