// Stand-in for Microsoft SQL Server (not the real product): starts the TDS listeners.
// Usage: dotnet run --project stubs/SqlServer [settings.json]
using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace SqlServerStandIn
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            var settings = ServerSettings.Load(args.Length > 0 ? args[0] : null);
            // Requests are carried out by an engine over the SQLite files in DataFolder instead of
            // a SQL Server engine.
            IEngine engine = new Engine.SqliteEngine(settings);
            var server = new TdsServer(settings, engine);
            var stop = new ManualResetEventSlim();
            Action<PosixSignalContext> onSignal = ctx => { ctx.Cancel = true; stop.Set(); };
            using var sigInt = PosixSignalRegistration.Create(PosixSignal.SIGINT, onSignal);
            using var sigTerm = PosixSignalRegistration.Create(PosixSignal.SIGTERM, onSignal);
            try
            {
                server.Start();
            }
            catch (Exception e)
            {
                Console.Error.WriteLine("cannot listen: " + e.Message);
                return 1;
            }
            stop.Wait();
            server.Stop();
            (engine as IDisposable)?.Dispose();
            return 0;
        }
    }
}
