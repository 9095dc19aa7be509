// Stand-in for the video site's live service, as a program for runs:
//   LiveServiceStub PORT [PROGRAMSFILE]
// then point the program at it with http_proxy=http://127.0.0.1:PORT/.
using System;
using System.Threading;

namespace Stubs.LiveService
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            var server = new LiveServer();
            if (args.Length > 1) server.Load(args[1]);
            server.Start(args.Length > 0 ? int.Parse(args[0]) : 0);
            Console.WriteLine("Live service stand-in on 127.0.0.1:{0} (alert stream on port {1})", server.Port, server.AlertPort);
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
