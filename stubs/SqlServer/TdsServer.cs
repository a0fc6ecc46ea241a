// Stand-in for Microsoft SQL Server (not the real product): accepts TDS connections, one thread each.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace SqlServerStandIn
{
    public sealed class TdsServer
    {
        readonly ServerSettings settings;
        readonly IEngine engine;
        readonly List<TcpListener> listeners = new List<TcpListener>();
        volatile bool stopping;

        public TdsServer(ServerSettings settings, IEngine engine) { this.settings = settings; this.engine = engine; }

        public void Start()
        {
            foreach (var port in settings.Ports)
            {
                var listener = new TcpListener(IPAddress.Parse(settings.Host), port);
                listener.Start();
                listeners.Add(listener);
                Console.WriteLine($"listening on {settings.Host}:{port}");
                new Thread(() => AcceptLoop(listener)) { IsBackground = true, Name = "accept " + port }.Start();
            }
        }

        public void Stop()
        {
            stopping = true;
            foreach (var l in listeners) l.Stop();
        }

        void AcceptLoop(TcpListener listener)
        {
            while (!stopping)
            {
                TcpClient client;
                try { client = listener.AcceptTcpClient(); }
                catch (Exception) { if (stopping) return; continue; }
                // Each client gets its own background thread, whereas SQL Server hands requests to
                // a shared pool of worker threads.
                new Thread(() => new TdsConnection(client, engine).Run()) { IsBackground = true, Name = "tds" }.Start();
            }
        }
    }
}
