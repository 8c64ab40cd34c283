// Stand-in for the FIO and FPS web services, used only to run and test the program on this
// machine. Usage: Servers.exe port fioRoot fpsGallery

using System;
using System.Threading;

namespace Servers
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length != 3)
            {
                Console.Error.WriteLine("Usage: Servers.exe port fioRoot fpsGallery");
                return 2;
            }
            var servers = new SoapServers(int.Parse(args[0]), args[1], args[2]);
            servers.Start();
            Console.WriteLine("FIO and FPS stand-in listening on http://127.0.0.1:" + args[0] + "/ (FIO root " + args[1] + ", FPS gallery " + args[2] + ")");
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }
    }
}
