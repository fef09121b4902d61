// Stand-in for the licence server's UserManager service: serves UserManagerServer at the
// address in App.config (appSettings "Url", 127.0.0.1) until Enter (with no console input, until killed).
using System;
using System.Configuration;

namespace UserManagerStub
{
    static class Program
    {
        static void Main()
        {
            string url = ConfigurationManager.AppSettings["Url"];
            using (UserManagerServer server = new UserManagerServer(url))
            {
                server.Start();
                Console.WriteLine("UserManager stand-in listening on " + url);
                if (Console.In.ReadLine() == null)
                    System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
            }
        }
    }
}
