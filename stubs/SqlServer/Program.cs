// Stand-in for the SQL Server instance (not SQL Server): the command line that starts it.
//   mono SqlServerStandIn.exe [--port N] [--data FOLDER] [--load DATABASE=SCRIPT.sql ...]
// --load creates DATABASE from the T-SQL script when the database does not exist yet.
using System;
using System.Threading;

namespace SqlServerStandIn
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int port = 14330;
            string data = "sqlserver-data";
            var loads = new System.Collections.Generic.List<string[]>();
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                if (args[i] == "--port") port = int.Parse(args[i + 1]);
                else if (args[i] == "--data") data = args[i + 1];
                else if (args[i] == "--load") loads.Add(args[i + 1].Split(new[] { '=' }, 2));
                else { Console.Error.WriteLine("usage: SqlServerStandIn [--port N] [--data FOLDER] [--load DATABASE=SCRIPT.sql ...]"); return 2; }
            }
            var server = new Server(data);
            foreach (var l in loads)
            {
                server.Load(l[0], l[1]);
                Console.WriteLine("database " + l[0] + " ready (" + server.PathOf(l[0]) + ")");
            }
            server.Start(port);
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," + server.Port);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }
}
