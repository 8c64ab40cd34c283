// Stand-in for the MUG Evolution handheld fingerprint device. It is a stand-in used to run and test the
// program on this machine: it connects over TCP to 127.0.0.1 (where the InTheHand.Net stand-in puts the
// program's RFCOMM listener), speaks the program's packet protocol from the device's side, sends its
// BlueID version and print captures, and answers the program's requests (ACK, or NAK when it refuses them)
// and status requests.
//
// Packet: FF 00 AA 55 | block length Int32 (whole packet) | header length Int16 = 16 | FC Int16 |
//         validation code Int32 | data length Int32 | SC Int16 | destination Int16 = 1 | data | 55 AA 00 FF
// (all little-endian). Data fields are ASCII, right-aligned and space-padded to fixed widths.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace EvolutionDevice
{
    public class DeviceMessage
    {
        public string ACN;
        public string[] Fields;
        public byte[] Image;
    }

    public class EvolutionDevice : IDisposable
    {
        private const short FC_Request = 2;
        private const short FC_ACK = 17;
        private const short FC_NAK = 18;
        private const short FC_StatusRequest = 33;
        private const short FC_StatusResponse = 34;
        private const short SC_AvailableAndReady = 33;
        private const int AckTimeoutSeconds = 40;

        // field widths after the 50-character ACN of each message the program sends; for the messages marked
        // in ImageMessages the last field is the length of the bytes that follow it
        private static readonly Dictionary<string, int[]> Layouts = new Dictionary<string, int[]>
        {
            { "SimpleResponse", new[] { 100, 10 } },
            { "SimpleResponse2", new[] { 100, 10, 10 } },
            { "ImageResponse", new[] { 100, 10, 10 } },
            { "ImageResponse2", new[] { 100, 10, 10, 10 } },
            { "ErrorResponse", new[] { 100, 255 } },
            { "SendConfig", new[] { 2, 2, 50, 3 } },
            { "SendConfigShowNameColumn", new[] { 20 } },
            { "SendConfigShowColors", new[] { 20 } },
            { "SendConfigSetNFIQThreshold", new[] { 20 } },
            { "SendConfigSetResponseToDevice", new[] { 20 } },
            { "SendFirmwareUpdate", new[] { 10 } },
        };
        private static readonly HashSet<string> ImageMessages =
            new HashSet<string> { "ImageResponse", "ImageResponse2", "SendFirmwareUpdate" };

        private readonly int _port;
        private readonly string _serial;
        private TcpClient _tcp;
        private NetworkStream _stream;
        private Thread _reader;
        private volatile bool _connected;
        private int _validationCode;
        private int _statusRequestsAnswered;

        private readonly object _writeLock = new object();
        private readonly object _lock = new object();   // guards everything below; pulsed on every change
        private readonly List<DeviceMessage> _received = new List<DeviceMessage>();
        private readonly HashSet<DeviceMessage> _returned = new HashSet<DeviceMessage>();
        private readonly Dictionary<int, bool?> _acks = new Dictionary<int, bool?>();

        public bool AnswerStatusRequests = true;
        public bool AcknowledgeRequests = true;

        public EvolutionDevice(int port, string serial)
        {
            _port = port;
            _serial = serial;
        }

        public int StatusRequestsAnswered
        {
            get { return Thread.VolatileRead(ref _statusRequestsAnswered); }
        }

        internal bool IsConnected
        {
            get { return _connected; }
        }

        public List<DeviceMessage> Received
        {
            get { lock (_lock) return new List<DeviceMessage>(_received); }
        }

        public void Connect()
        {
            _tcp = new TcpClient();
            _tcp.Connect(IPAddress.Loopback, _port);
            _stream = _tcp.GetStream();
            _connected = true;
            _reader = new Thread(ReadLoop) { IsBackground = true, Name = "EvolutionDevice reader" };
            _reader.Start();
        }

        // connects, retrying until the program listens; past the deadline the last SocketException is thrown
        public void Connect(DateTime deadline)
        {
            while (true)
            {
                try
                {
                    Connect();
                    return;
                }
                catch (SocketException)
                {
                    if (DateTime.UtcNow > deadline)
                        throw;
                    Thread.Sleep(200);
                }
            }
        }

        public bool SendBlueIDVersion(int version)
        {
            var data = new MemoryStream();
            PutText(data, "BlueIDVersion", 50);
            PutText(data, _serial, 50);
            PutText(data, version.ToString(), 10);
            return SendRequest(data.ToArray());
        }

        // OnePrintCaptured or TwoPrintsCaptured; each print is (finger number, WSQ bytes)
        public bool SendCapture(string referenceId, params KeyValuePair<int, byte[]>[] prints)
        {
            if (prints.Length != 1 && prints.Length != 2)
                throw new ArgumentException("a capture has one or two prints, not " + prints.Length);
            var data = new MemoryStream();
            PutText(data, prints.Length == 1 ? "OnePrintCaptured" : "TwoPrintsCaptured", 50);
            PutText(data, _serial, 50);
            PutText(data, referenceId, 100);
            foreach (var print in prints)
            {
                PutText(data, print.Key.ToString(), 2);
                PutText(data, print.Value.Length.ToString(), 10);
                data.Write(print.Value, 0, print.Value.Length);
            }
            return SendRequest(data.ToArray());
        }

        // the first message with this ACN that WaitFor has not returned yet, or null after the timeout
        public DeviceMessage WaitFor(string acn, int timeoutSeconds)
        {
            DateTime deadline = DateTime.UtcNow.AddSeconds(timeoutSeconds);
            lock (_lock)
            {
                while (true)
                {
                    foreach (var m in _received)
                    {
                        if (m.ACN == acn && !_returned.Contains(m))
                        {
                            _returned.Add(m);
                            return m;
                        }
                    }
                    TimeSpan left = deadline - DateTime.UtcNow;
                    if (left <= TimeSpan.Zero)
                        return null;
                    Monitor.Wait(_lock, left);
                }
            }
        }

        public void Close()
        {
            if (_tcp != null)
                _tcp.Close();
        }

        public void Dispose()
        {
            Close();
        }

        // sends a Request with the next validation code and waits for the program's ACK (true) or NAK (false)
        private bool SendRequest(byte[] data)
        {
            int code = Interlocked.Increment(ref _validationCode);
            lock (_lock)
                _acks[code] = null;
            Write(BuildPacket(FC_Request, code, data));

            DateTime deadline = DateTime.UtcNow.AddSeconds(AckTimeoutSeconds);
            lock (_lock)
            {
                while (_acks[code] == null && _connected)
                {
                    TimeSpan left = deadline - DateTime.UtcNow;
                    if (left <= TimeSpan.Zero)
                        break;
                    Monitor.Wait(_lock, left);
                }
                bool acked = _acks[code] == true;
                _acks.Remove(code);
                return acked;
            }
        }

        private void ReadLoop()
        {
            try
            {
                byte[] packet;
                while ((packet = ReadPacket()) != null)
                    Handle(packet);
            }
            catch (IOException)
            {
            }
            catch (ObjectDisposedException)
            {
            }
            finally
            {
                lock (_lock)
                {
                    _connected = false;
                    Monitor.PulseAll(_lock);
                }
            }
        }

        private void Handle(byte[] packet)
        {
            short fc = BitConverter.ToInt16(packet, 10);
            int code = BitConverter.ToInt32(packet, 12);
            int dataLength = Math.Max(0, Math.Min(BitConverter.ToInt32(packet, 16), packet.Length - 28));
            byte[] data = new byte[dataLength];
            Buffer.BlockCopy(packet, 24, data, 0, dataLength);

            switch (fc)
            {
                case FC_Request:
                    Write(BuildPacket(AcknowledgeRequests ? FC_ACK : FC_NAK, code, null));
                    DeviceMessage message = Parse(data);
                    lock (_lock)
                    {
                        _received.Add(message);
                        Monitor.PulseAll(_lock);
                    }
                    break;
                case FC_StatusRequest:
                    if (AnswerStatusRequests)
                    {
                        Write(BuildPacket(FC_StatusResponse, code, null));
                        Interlocked.Increment(ref _statusRequestsAnswered);
                    }
                    break;
                case FC_ACK:
                case FC_NAK:
                    lock (_lock)
                    {
                        if (_acks.ContainsKey(code))
                            _acks[code] = fc == FC_ACK;
                        Monitor.PulseAll(_lock);
                    }
                    break;
            }
        }

        private static DeviceMessage Parse(byte[] data)
        {
            int pos = 0;
            var message = new DeviceMessage { ACN = Text(data, ref pos, 50) };
            int[] widths;
            if (!Layouts.TryGetValue(message.ACN, out widths))
            {
                message.Fields = new[] { Text(data, ref pos, data.Length - pos) };
                return message;
            }
            message.Fields = new string[widths.Length];
            for (int i = 0; i < widths.Length; i++)
                message.Fields[i] = Text(data, ref pos, widths[i]);
            if (ImageMessages.Contains(message.ACN))
            {
                int length;
                int.TryParse(message.Fields[widths.Length - 1], out length);
                length = Math.Max(0, Math.Min(length, data.Length - pos));
                message.Image = new byte[length];
                Buffer.BlockCopy(data, pos, message.Image, 0, length);
            }
            return message;
        }

        // next field of the given width (or what is left of the data), trimmed
        private static string Text(byte[] data, ref int pos, int width)
        {
            int n = Math.Max(0, Math.Min(width, data.Length - pos));
            string s = Encoding.ASCII.GetString(data, pos, n).Trim();
            pos += n;
            return s;
        }

        private static void PutText(Stream s, string value, int width)
        {
            byte[] b = Encoding.ASCII.GetBytes((value ?? "").PadLeft(width).Substring(0, width));
            s.Write(b, 0, b.Length);
        }

        private static byte[] BuildPacket(short fc, int validationCode, byte[] data)
        {
            int dataLength = data == null ? 0 : data.Length;
            var p = new MemoryStream();
            p.Write(new byte[] { 0xFF, 0x00, 0xAA, 0x55 }, 0, 4);
            p.Write(BitConverter.GetBytes(28 + dataLength), 0, 4);
            p.Write(BitConverter.GetBytes((short)16), 0, 2);
            p.Write(BitConverter.GetBytes(fc), 0, 2);
            p.Write(BitConverter.GetBytes(validationCode), 0, 4);
            p.Write(BitConverter.GetBytes(dataLength), 0, 4);
            p.Write(BitConverter.GetBytes(SC_AvailableAndReady), 0, 2);
            p.Write(BitConverter.GetBytes((short)1), 0, 2);
            if (dataLength > 0)
                p.Write(data, 0, dataLength);
            p.Write(new byte[] { 0x55, 0xAA, 0x00, 0xFF }, 0, 4);
            return p.ToArray();
        }

        private void Write(byte[] packet)
        {
            lock (_writeLock)
                _stream.Write(packet, 0, packet.Length);
        }

        // the next complete packet (start found, block length read, stop checked), or null at end of stream
        private byte[] ReadPacket()
        {
            byte[] start = { 0xFF, 0x00, 0xAA, 0x55 };
            while (true)
            {
                int matched = 0;
                while (matched < 4)
                {
                    int b = _stream.ReadByte();
                    if (b < 0)
                        return null;
                    if (b == start[matched])
                        matched++;
                    else
                        matched = b == 0xFF ? 1 : 0;
                }
                byte[] lengthBytes = ReadExactly(4);
                if (lengthBytes == null)
                    return null;
                int blockLength = BitConverter.ToInt32(lengthBytes, 0);
                if (blockLength < 28)
                    continue;
                byte[] rest = ReadExactly(blockLength - 8);
                if (rest == null)
                    return null;
                byte[] packet = new byte[blockLength];
                Buffer.BlockCopy(start, 0, packet, 0, 4);
                Buffer.BlockCopy(lengthBytes, 0, packet, 4, 4);
                Buffer.BlockCopy(rest, 0, packet, 8, rest.Length);
                if (packet[blockLength - 4] == 0x55 && packet[blockLength - 3] == 0xAA &&
                    packet[blockLength - 2] == 0x00 && packet[blockLength - 1] == 0xFF)
                    return packet;
            }
        }

        private byte[] ReadExactly(int count)
        {
            byte[] buffer = new byte[count];
            int got = 0;
            while (got < count)
            {
                int n = _stream.Read(buffer, got, count - got);
                if (n <= 0)
                    return null;
                got += n;
            }
            return buffer;
        }
    }
}
