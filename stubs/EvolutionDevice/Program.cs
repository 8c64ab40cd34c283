// Stand-in for the MUG Evolution handheld fingerprint device: the command line. It is a stand-in used to run
// and test the program on this machine.
//   EvolutionDevice [--port N] [--serial S] [--ref R] [--version V] [--image-out FILE] [--timeout SECONDS] [FINGER=FILE ...]
// Connects to 127.0.0.1:port (default: environment BLUETOOTH_PORT), retrying until the program listens; sends
// BlueIDVersion when --version is given; waits for the program's config messages to stop; sends the capture
// made from the FINGER=FILE pairs (1 or 2, FINGER is the finger number, FILE the WSQ); prints every message it
// receives; saves a received image to --image-out. Exit 0 when an answer to the capture arrives, 1 when the
// time limit (default 120 s) passes or the connection drops first. Without a capture it stays until the time
// limit or the connection drops, and exits 0.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Threading;

namespace EvolutionDevice
{
    internal static class Program
    {
        private static readonly string[] Answers =
            { "SimpleResponse", "SimpleResponse2", "ImageResponse", "ImageResponse2", "ErrorResponse" };

        private static int Main(string[] args)
        {
            string portText = Environment.GetEnvironmentVariable("BLUETOOTH_PORT");
            string serial = "";
            string referenceId = "";
            string versionText = null;
            string imageOut = null;
            int timeout = 120;
            var prints = new List<KeyValuePair<int, byte[]>>();

            for (int i = 0; i < args.Length; i++)
            {
                string a = args[i];
                if (a.StartsWith("--") && i + 1 >= args.Length)
                    return Usage("missing value after " + a);
                int finger;
                switch (a)
                {
                    case "--port": portText = args[++i]; break;
                    case "--serial": serial = args[++i]; break;
                    case "--ref": referenceId = args[++i]; break;
                    case "--version": versionText = args[++i]; break;
                    case "--image-out": imageOut = args[++i]; break;
                    case "--timeout":
                        if (!int.TryParse(args[++i], out timeout))
                            return Usage("bad --timeout " + args[i]);
                        break;
                    default:
                        int eq = a.IndexOf('=');
                        if (eq < 1 || !int.TryParse(a.Substring(0, eq), out finger))
                            return Usage("unknown argument " + a);
                        prints.Add(new KeyValuePair<int, byte[]>(finger, File.ReadAllBytes(a.Substring(eq + 1))));
                        break;
                }
            }
            int port, version = 0;
            if (!int.TryParse(portText, out port))
                return Usage("no port: give --port or set BLUETOOTH_PORT");
            if (versionText != null && !int.TryParse(versionText, out version))
                return Usage("bad --version " + versionText);
            if (prints.Count > 2)
                return Usage("a capture has one or two prints");

            DateTime deadline = DateTime.UtcNow.AddSeconds(timeout);
            var device = new EvolutionDevice(port, serial);
            try
            {
                device.Connect(deadline);
            }
            catch (SocketException)
            {
                Console.WriteLine("could not connect to 127.0.0.1:" + port);
                return 1;
            }
            Console.WriteLine("connected to 127.0.0.1:" + port);

            // the sends run beside the loop below, which prints what arrives meanwhile
            int answerFrom = -1;
            var sender = new Thread(() =>
            {
                try
                {
                    if (versionText != null)
                        Console.WriteLine("sent BlueIDVersion " + version + ": " + Acked(device.SendBlueIDVersion(version)));
                    if (prints.Count > 0)
                    {
                        WaitForQuiet(device, deadline);
                        Volatile.Write(ref answerFrom, device.Received.Count);
                        bool ok = device.SendCapture(referenceId, prints.ToArray());
                        Console.WriteLine("sent " + (prints.Count == 1 ? "OnePrintCaptured" : "TwoPrintsCaptured") +
                            " ref '" + referenceId + "' fingers " + string.Join(",", prints.Select(p => p.Key)) + ": " + Acked(ok));
                    }
                }
                catch (IOException e)
                {
                    Console.WriteLine("send failed: " + e.Message);
                }
            }) { IsBackground = true };
            sender.Start();

            int printed = 0;
            while (true)
            {
                List<DeviceMessage> received = device.Received;
                bool answered = false;
                for (; printed < received.Count; printed++)
                {
                    DeviceMessage m = received[printed];
                    Console.WriteLine(Describe(m));
                    if (m.Image != null && imageOut != null)
                    {
                        File.WriteAllBytes(imageOut, m.Image);
                        Console.WriteLine("image saved to " + imageOut);
                    }
                    int from = Volatile.Read(ref answerFrom);
                    if (from >= 0 && printed >= from && Answers.Contains(m.ACN))
                        answered = true;
                }
                if (answered)
                {
                    device.Close();
                    return 0;
                }
                if (!device.IsConnected)
                {
                    Console.WriteLine("disconnected");
                    return prints.Count > 0 ? 1 : 0;
                }
                if (DateTime.UtcNow > deadline)
                {
                    Console.WriteLine("time limit reached");
                    device.Close();
                    return prints.Count > 0 ? 1 : 0;
                }
                Thread.Sleep(100);
            }
        }

        // lets the program's config messages arrive first: waits until 3 s pass without a new message (at most 15 s)
        private static void WaitForQuiet(EvolutionDevice device, DateTime deadline)
        {
            DateTime cap = DateTime.UtcNow.AddSeconds(15);
            DateTime lastChange = DateTime.UtcNow;
            int seen = device.Received.Count;
            while (DateTime.UtcNow - lastChange < TimeSpan.FromSeconds(3) && DateTime.UtcNow < cap &&
                   DateTime.UtcNow < deadline && device.IsConnected)
            {
                Thread.Sleep(200);
                int count = device.Received.Count;
                if (count != seen)
                {
                    seen = count;
                    lastChange = DateTime.UtcNow;
                }
            }
        }

        private static string Describe(DeviceMessage m)
        {
            var parts = new List<string>(m.Fields);
            if (m.Image != null)
                parts.Add("<" + m.Image.Length + " bytes>");
            return parts.Count == 0 ? m.ACN : m.ACN + " " + string.Join(" | ", parts);
        }

        private static string Acked(bool ok)
        {
            return ok ? "acknowledged" : "not acknowledged";
        }

        private static int Usage(string why)
        {
            Console.Error.WriteLine(why);
            Console.Error.WriteLine("usage: EvolutionDevice [--port N] [--serial S] [--ref R] [--version V] [--image-out FILE] [--timeout SECONDS] [FINGER=FILE ...]");
            return 2;
        }
    }
}
