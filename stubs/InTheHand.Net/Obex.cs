// Stand-in for the InTheHand.Net Bluetooth library (namespace InTheHand.Net: ObexWebRequest, ObexWebResponse).
// It is a stand-in used to run and test the program on this machine: an OBEX push copies the request body
// into the folder given in the environment variable OBEX_INBOX, named after the last segment of the Uri.
using System;
using System.IO;

namespace InTheHand.Net
{
    public class ObexWebRequest
    {
        private readonly Uri _uri;
        private byte[] _body = new byte[0];

        public ObexWebRequest(Uri requestUri)
        {
            _uri = requestUri;
        }

        public void ReadFile(string fileName)
        {
            _body = File.ReadAllBytes(fileName);
        }

        public ObexWebResponse GetResponse()
        {
            string inbox = Environment.GetEnvironmentVariable("OBEX_INBOX");
            if (string.IsNullOrEmpty(inbox))
                throw new InvalidOperationException("OBEX_INBOX is not set");

            // the Uri is "obex://address/" + file name, and the file name may be a full path (/ or \)
            string path = Uri.UnescapeDataString(_uri.AbsolutePath);
            string[] parts = path.Split(new[] { '/', '\\' }, StringSplitOptions.RemoveEmptyEntries);
            if (parts.Length == 0)
                throw new ArgumentException("No file name in " + _uri);

            File.WriteAllBytes(Path.Combine(inbox, parts[parts.Length - 1]), _body);
            return new ObexWebResponse();
        }
    }

    public class ObexWebResponse
    {
        public void Close()
        {
        }
    }
}
