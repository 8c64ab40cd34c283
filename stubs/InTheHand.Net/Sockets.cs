// Stand-in for the InTheHand.Net Bluetooth library (namespace InTheHand.Net.Sockets: BluetoothListener,
// BluetoothClient). It is a stand-in used to run and test the program on this machine: an RFCOMM
// connection is a TCP connection on 127.0.0.1 at the port given in the environment variable BLUETOOTH_PORT.
using System;
using System.Net;
using System.Net.Sockets;

namespace InTheHand.Net.Sockets
{
    public class BluetoothListener
    {
        private readonly Guid _service;
        private TcpListener _listener;

        public BluetoothListener(Guid service)
        {
            _service = service;
        }

        public void Start()
        {
            string port = Environment.GetEnvironmentVariable("BLUETOOTH_PORT");
            if (string.IsNullOrEmpty(port))
                throw new InvalidOperationException("BLUETOOTH_PORT is not set");
            _listener = new TcpListener(IPAddress.Loopback, int.Parse(port));
            // the program stops and recreates its listener on each reconnect: allow an immediate rebind
            _listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
            _listener.Start();
        }

        public bool Pending()
        {
            return _listener.Pending();
        }

        public BluetoothClient AcceptBluetoothClient()
        {
            return new BluetoothClient(_listener.AcceptTcpClient());
        }

        public void Stop()
        {
            if (_listener != null)
                _listener.Stop();
        }
    }

    public class BluetoothClient : IDisposable
    {
        private readonly TcpClient _tcp;
        private readonly IPEndPoint _remote;

        internal BluetoothClient(TcpClient tcp)
        {
            _tcp = tcp;
            _remote = (IPEndPoint)tcp.Client.RemoteEndPoint;
        }

        // the peer's host name by reverse lookup, or its address text when that fails
        public string RemoteMachineName
        {
            get
            {
                try
                {
                    return Dns.GetHostEntry(_remote.Address).HostName;
                }
                catch (SocketException)
                {
                    return _remote.Address.ToString();
                }
            }
        }

        public IPEndPoint RemoteEndPoint
        {
            get { return _remote; }
        }

        public int Available
        {
            get { return _tcp.Available; }
        }

        // true while the peer is still there: a readable socket with nothing to read means it has closed
        public bool Connected
        {
            get
            {
                try
                {
                    Socket s = _tcp.Client;
                    if (s == null || !s.Connected)
                        return false;
                    return !(s.Poll(0, SelectMode.SelectRead) && s.Available == 0);
                }
                catch (SocketException)
                {
                    return false;
                }
                catch (ObjectDisposedException)
                {
                    return false;
                }
            }
        }

        public NetworkStream GetStream()
        {
            return _tcp.GetStream();
        }

        public void Close()
        {
            _tcp.Close();
        }

        public void Dispose()
        {
            _tcp.Close();
        }
    }
}
