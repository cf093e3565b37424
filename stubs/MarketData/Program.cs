// Stand-in for the market-data web services (see Server.cs): started as
// mono MarketData.exe PORT DATAFOLDER, it answers on http://127.0.0.1:PORT/ until stopped.
using System;
using System.Threading;

namespace MarketData
{
    static class Program
    {
        static void Main(string[] args)
        {
            new Server(args[1]).Start(int.Parse(args[0]));
            Console.WriteLine("Market-data stand-in listening on http://127.0.0.1:" + args[0] + "/");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
