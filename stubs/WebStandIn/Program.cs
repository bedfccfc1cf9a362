// Stands in for the servers this machine can't reach (the proxies checked, the proxy judges, the proxy-list
// and search pages): starts the listeners of StandIn that the command line names and runs until stopped.
// mono WebStandIn.exe --pages DIR --web 8080 --http 8081:transparent --socks4 8084 --socks5 8085
using System;
using System.Threading;

namespace WebStandIn
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string pages = ".";
            for (int i = 0; i + 1 < args.Length; i += 2)
                if (args[i] == "--pages")
                    pages = args[i + 1];
            var standIn = new StandIn(pages);
            try
            {
                if (args.Length % 2 != 0)
                    throw new ArgumentException("an option without its value");
                for (int i = 0; i < args.Length; i += 2)
                {
                    if (args[i] == "--pages")
                        continue;
                    string[] value = args[i + 1].Split(':');
                    int port = int.Parse(value[0]);
                    switch (args[i])
                    {
                        case "--web": port = standIn.Web(port); break;
                        case "--http": port = standIn.HttpProxy(port, value.Length > 1 ? value[1] : "elite"); break;
                        case "--socks4": port = standIn.Socks4(port); break;
                        case "--socks5": port = standIn.Socks5(port); break;
                        default: throw new ArgumentException("unknown option " + args[i]);
                    }
                    Console.WriteLine("{0} {1} listening on 127.0.0.1:{2}", args[i], args[i + 1], port);
                }
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(e.Message);
                Console.Error.WriteLine("usage: WebStandIn.exe --pages DIR --web PORT [--http PORT:transparent|anonymous|elite]... [--socks4 PORT] [--socks5 PORT]");
                standIn.Dispose();
                return 1;
            }
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }
}
