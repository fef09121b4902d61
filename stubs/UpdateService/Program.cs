// Stand-in for the update and licence web service of 008 LiveUpdates (see UpdateServer.cs).
// Usage: UpdateService.exe [port] [updates.xml]
using System;
using System.IO;
using System.Threading;

namespace UpdateService
{
    static class Program
    {
        static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 8090;
            string data = args.Length > 1 ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "updates.xml");
            using (var server = new UpdateServer(port, data))
            {
                server.Start();
                Console.WriteLine("Update service on " + server.BaseUrl);
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }
}
