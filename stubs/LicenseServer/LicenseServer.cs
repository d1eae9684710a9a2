// Stand-in for the online licence server that 040 Teltano.LicenseSystem (through 050 AgroCADBaselib) talks to,
// and for the web page its internet check fetches. Listens on 127.0.0.1 only. It grants nothing: every licence
// request (a POST: login, logout, release, ...) is refused with 403; a GET (the internet check, also when sent
// through this server as a proxy) is answered 204. Start: LicenseServer [port] (0 or none: a free port).
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace LicenseServerStandIn
{
    public class LicenseServer
    {
        private readonly TcpListener listener;
        public int Port { get; }
        public string Url => "http://127.0.0.1:" + Port + "/";
        // Each request seen: "METHOD target body".
        public List<string> Requests { get; } = new List<string>();

        public LicenseServer(int port)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public void Stop() { listener.Stop(); }

        private void Serve()
        {
            while (true)
            {
                TcpClient client;
                try { client = listener.AcceptTcpClient(); }
                catch { return; }
                try { using (client) Answer(client.GetStream()); }
                catch (IOException) { }
            }
        }

        private void Answer(NetworkStream stream)
        {
            var reader = new StreamReader(stream, Encoding.ASCII);
            string[] start = (reader.ReadLine() ?? "").Split(' ');
            int length = 0;
            string line;
            while (!string.IsNullOrEmpty(line = reader.ReadLine()))
                if (line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase))
                    length = int.Parse(line.Substring(15).Trim());
            var body = new char[length];
            for (int read = 0; read < length;) read += reader.Read(body, read, length - read);
            string method = start[0], target = start.Length > 1 ? start[1] : "/";
            lock (Requests) Requests.Add(method + " " + target + " " + new string(body));
            Console.WriteLine(method + " " + target);

            string status = "204 No Content", text = "";
            if (method != "GET")
            {
                string action = target.TrimEnd('/');
                action = action.Substring(action.LastIndexOf('/') + 1);
                status = "403 Forbidden";
                text = "refused by the licence server stand-in (" + action + "): it grants no session";
            }
            byte[] content = Encoding.UTF8.GetBytes(text);
            byte[] head = Encoding.ASCII.GetBytes("HTTP/1.1 " + status + "\r\nContent-Type: text/plain; charset=utf-8\r\nContent-Length: " + content.Length + "\r\nConnection: close\r\n\r\n");
            stream.Write(head, 0, head.Length);
            stream.Write(content, 0, content.Length);
        }

        public static void Main(string[] args)
        {
            var server = new LicenseServer(args.Length > 0 ? int.Parse(args[0]) : 0);
            Console.WriteLine("licence server stand-in (refuses every licence request) at " + server.Url);
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
