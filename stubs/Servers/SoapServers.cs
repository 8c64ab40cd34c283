// Stand-in for the FIO and FPS web services, used only to run and test the program on this
// machine. It answers the SOAP 1.1 document/literal wrapped calls the program's proxies make,
// serving FIO files from a folder and FPS searches from a sample gallery folder.

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml;

namespace Servers
{
    public class SoapServers
    {
        const string SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";
        const string FioNs = "http://calnenex.com/FIO/FIOService";
        const string FpsNs = "http://dataworksplus.com/FPS/FPSService";

        readonly int port;
        readonly string fioRoot;
        readonly string fpsGallery;
        readonly HttpListener listener = new HttpListener();
        readonly Dictionary<string, List<string>> searches = new Dictionary<string, List<string>>();
        int nextReference;
        Thread thread;

        public SoapServers(int port, string fioRoot, string fpsGallery)
        {
            this.port = port;
            this.fioRoot = fioRoot;
            this.fpsGallery = fpsGallery;
        }

        public void Start()
        {
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            thread = new Thread(Loop) { IsBackground = true, Name = "SoapServers" };
            thread.Start();
        }

        public void Stop()
        {
            listener.Close();
            if (thread != null) thread.Join(5000);
        }

        void Loop()
        {
            while (true)
            {
                HttpListenerContext context;
                try { context = listener.GetContext(); }
                catch (Exception) { return; } // listener closed
                ThreadPool.QueueUserWorkItem(_ => Handle(context));
            }
        }

        void Handle(HttpListenerContext context)
        {
            int status = 200;
            string reply;
            try
            {
                if (context.Request.HttpMethod != "POST")
                {
                    status = 405;
                    reply = Fault("soap:Client", "Only POST is supported.");
                }
                else
                {
                    var doc = new XmlDocument();
                    using (var input = context.Request.InputStream) doc.Load(input);
                    var ns = new XmlNamespaceManager(doc.NameTable);
                    ns.AddNamespace("soap", SoapNs);
                    var body = doc.SelectSingleNode("/soap:Envelope/soap:Body", ns);
                    var op = body == null ? null : body.ChildNodes.OfType<XmlElement>().FirstOrDefault();
                    var parts = op == null ? null : Dispatch(op);
                    if (parts == null)
                    {
                        status = 500;
                        reply = Fault("soap:Client", op == null
                            ? "No operation in the SOAP body."
                            : "Unknown operation " + op.LocalName + " in namespace " + op.NamespaceURI + ".");
                    }
                    else
                    {
                        reply = Response(op.LocalName, op.NamespaceURI, parts);
                    }
                }
            }
            catch (Exception ex)
            {
                status = 500;
                reply = Fault("soap:Server", ex.Message);
            }
            var bytes = new UTF8Encoding(false).GetBytes(reply);
            context.Response.StatusCode = status;
            context.Response.ContentType = "text/xml; charset=utf-8";
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        // Returns the reply's child elements in order, or null for an unknown operation.
        List<KeyValuePair<string, object>> Dispatch(XmlElement op)
        {
            if (op.NamespaceURI == FioNs)
            {
                switch (op.LocalName)
                {
                    case "R": case "RLocal": return FioRead(op);
                    case "W": return FioWrite(op);
                    case "X": case "XLocal": return FioExists(op);
                    case "D": return FioDelete(op);
                }
            }
            else if (op.NamespaceURI == FpsNs)
            {
                switch (op.LocalName)
                {
                    case "SearchWSQ": return SearchWSQ(op);
                    case "SearchResults": return SearchResults(op);
                    case "SearchResultDataReturn": return SearchResultDataReturn(op);
                    case "SearchResultThumbnailReturn": return SearchResultThumbnailReturn(op);
                    case "UserLogonR": return UserLogonR(op);
                }
            }
            return null;
        }

        // ---- FIO ----

        string FioPath(string name)
        {
            var relative = (name ?? "").Replace('\\', Path.DirectorySeparatorChar).TrimStart(Path.DirectorySeparatorChar);
            return Path.Combine(fioRoot, relative);
        }

        List<KeyValuePair<string, object>> FioRead(XmlElement op)
        {
            var name = Text(op, "N");
            var path = FioPath(name);
            var result = Parts();
            if (!File.Exists(path))
            {
                Add(result, op.LocalName + "Result", 1);
                Add(result, "C", new byte[0]);
                Add(result, "E", "File not found: " + name);
                return result;
            }
            Add(result, op.LocalName + "Result", 0);
            Add(result, "C", File.ReadAllBytes(path));
            Add(result, "E", "");
            return result;
        }

        List<KeyValuePair<string, object>> FioWrite(XmlElement op)
        {
            var result = Parts();
            try
            {
                File.WriteAllBytes(FioPath(Text(op, "N")), Bytes(op, "C"));
                Add(result, "WResult", 0);
                Add(result, "E", "");
            }
            catch (Exception ex)
            {
                Add(result, "WResult", 1);
                Add(result, "E", ex.Message);
            }
            return result;
        }

        List<KeyValuePair<string, object>> FioExists(XmlElement op)
        {
            var result = Parts();
            Add(result, op.LocalName + "Result", 0);
            Add(result, "F", File.Exists(FioPath(Text(op, "N"))));
            Add(result, "E", "");
            return result;
        }

        List<KeyValuePair<string, object>> FioDelete(XmlElement op)
        {
            var name = Text(op, "N");
            var path = FioPath(name);
            var result = Parts();
            if (!File.Exists(path))
            {
                Add(result, "DResult", 1);
                Add(result, "E", "File not found: " + name);
                return result;
            }
            try
            {
                File.Delete(path);
                Add(result, "DResult", 0);
                Add(result, "E", "");
            }
            catch (Exception ex)
            {
                Add(result, "DResult", 1);
                Add(result, "E", ex.Message);
            }
            return result;
        }

        // ---- FPS ----

        List<KeyValuePair<string, object>> SearchWSQ(XmlElement op)
        {
            var wsq = Bytes(op, "WSQ");
            var judge = Bytes(op, "WSQJudge");
            var result = Parts();
            if (wsq.Length == 0)
            {
                Add(result, "ReferenceId", "");
                Add(result, "Success", false);
                Add(result, "ErrorStr", "No WSQ print was sent.");
                return result;
            }
            var hits = new List<string>();
            foreach (var record in Directory.GetDirectories(fpsGallery).OrderBy(d => d, StringComparer.Ordinal))
            {
                var printPath = Path.Combine(record, "print.wsq");
                if (!File.Exists(printPath)) continue;
                var print = File.ReadAllBytes(printPath);
                if (print.SequenceEqual(wsq) || (judge.Length > 0 && print.SequenceEqual(judge)))
                    hits.Add(record);
            }
            string id;
            lock (searches)
            {
                nextReference++;
                id = "REF" + nextReference.ToString("D6");
                searches[id] = hits;
            }
            Add(result, "ReferenceId", id);
            Add(result, "Success", true);
            Add(result, "ErrorStr", "");
            return result;
        }

        List<string> FindSearch(string id)
        {
            lock (searches)
            {
                List<string> hits;
                return id != null && searches.TryGetValue(id, out hits) ? hits : null;
            }
        }

        List<KeyValuePair<string, object>> SearchResults(XmlElement op)
        {
            var id = Text(op, "ReferenceId");
            var hits = FindSearch(id);
            var result = Parts();
            Add(result, "SearchPending", false);
            Add(result, "NumberOfHits", hits == null ? 0 : hits.Count);
            Add(result, "Success", hits != null);
            Add(result, "ErrorStr", hits == null ? "Unknown reference id: " + id : "");
            return result;
        }

        // The hit record's folder, or null with error set.
        string FindHit(XmlElement op, out string error)
        {
            var id = Text(op, "ReferenceId");
            var hits = FindSearch(id);
            if (hits == null)
            {
                error = "Unknown reference id: " + id;
                return null;
            }
            int hit;
            if (!int.TryParse(Text(op, "HitNumber"), out hit) || hit < 1 || hit > hits.Count)
            {
                error = "Hit number " + Text(op, "HitNumber") + " is out of range (1 to " + hits.Count + ").";
                return null;
            }
            error = "";
            return hits[hit - 1];
        }

        List<KeyValuePair<string, object>> SearchResultDataReturn(XmlElement op)
        {
            string error;
            var record = FindHit(op, out error);
            var prompts = new List<string>();
            var values = new List<string>();
            if (record != null)
            {
                foreach (var line in File.ReadAllLines(Path.Combine(record, "data.txt")))
                {
                    var eq = line.IndexOf('=');
                    if (eq < 0) continue;
                    prompts.Add(line.Substring(0, eq));
                    values.Add(line.Substring(eq + 1));
                }
            }
            var result = Parts();
            Add(result, "DataPrompts", prompts.ToArray());
            Add(result, "DataVals", values.ToArray());
            Add(result, "NumDataItems", prompts.Count);
            Add(result, "Success", record != null);
            Add(result, "ErrorStr", error);
            return result;
        }

        List<KeyValuePair<string, object>> SearchResultThumbnailReturn(XmlElement op)
        {
            string error;
            var record = FindHit(op, out error);
            var result = Parts();
            Add(result, "Image", record == null ? new byte[0] : File.ReadAllBytes(Path.Combine(record, "picture.bmp")));
            Add(result, "Success", record != null);
            Add(result, "ErrorStr", error);
            return result;
        }

        List<KeyValuePair<string, object>> UserLogonR(XmlElement op)
        {
            var user = Text(op, "UserName");
            var password = Text(op, "Password");
            string[] match = null;
            foreach (var line in File.ReadAllLines(Path.Combine(fpsGallery, "users.txt")))
            {
                var fields = line.Split(new[] { ',' }, 3);
                if (fields.Length >= 2 && fields[0] == user && fields[1] == password)
                {
                    match = fields;
                    break;
                }
            }
            var ret = Parts();
            Add(ret, "Success", match != null);
            Add(ret, "ErrorStr", match == null ? "Invalid user name or password." : "");
            Add(ret, "Warning", match != null && match.Length == 3);
            Add(ret, "WarningMsg", match != null && match.Length == 3 ? match[2] : "");
            var result = Parts();
            Add(result, "UserLogonRResult", ret);
            return result;
        }

        // ---- XML helpers ----

        static List<KeyValuePair<string, object>> Parts() { return new List<KeyValuePair<string, object>>(); }

        static void Add(List<KeyValuePair<string, object>> parts, string name, object value)
        {
            parts.Add(new KeyValuePair<string, object>(name, value));
        }

        static string Text(XmlElement op, string name)
        {
            var e = op.ChildNodes.OfType<XmlElement>().FirstOrDefault(c => c.LocalName == name);
            return e == null ? null : e.InnerText;
        }

        static byte[] Bytes(XmlElement op, string name)
        {
            var text = Text(op, name);
            return string.IsNullOrWhiteSpace(text) ? new byte[0] : Convert.FromBase64String(text.Trim());
        }

        static string Response(string op, string ns, List<KeyValuePair<string, object>> parts)
        {
            return Envelope(w =>
            {
                w.WriteStartElement(op + "Response", ns);
                WriteParts(w, ns, parts);
                w.WriteEndElement();
            });
        }

        static void WriteParts(XmlWriter w, string ns, List<KeyValuePair<string, object>> parts)
        {
            foreach (var part in parts)
            {
                w.WriteStartElement(part.Key, ns);
                var value = part.Value;
                if (value is bool) w.WriteString((bool)value ? "true" : "false");
                else if (value is int) w.WriteString(((int)value).ToString(System.Globalization.CultureInfo.InvariantCulture));
                else if (value is byte[]) w.WriteString(Convert.ToBase64String((byte[])value));
                else if (value is string[]) foreach (var s in (string[])value) w.WriteElementString("string", ns, s);
                else if (value is List<KeyValuePair<string, object>>) WriteParts(w, ns, (List<KeyValuePair<string, object>>)value);
                else if (value != null) w.WriteString(value.ToString());
                w.WriteFullEndElement();
            }
        }

        static string Fault(string code, string message)
        {
            return Envelope(w =>
            {
                w.WriteStartElement("soap", "Fault", SoapNs);
                w.WriteElementString("faultcode", code);
                w.WriteElementString("faultstring", message);
                w.WriteEndElement();
            });
        }

        static string Envelope(Action<XmlWriter> writeBody)
        {
            var sb = new StringBuilder();
            var settings = new XmlWriterSettings { OmitXmlDeclaration = false, Encoding = Encoding.UTF8 };
            using (var w = XmlWriter.Create(new StringWriterUtf8(sb), settings))
            {
                w.WriteStartElement("soap", "Envelope", SoapNs);
                w.WriteStartElement("soap", "Body", SoapNs);
                writeBody(w);
                w.WriteEndElement();
                w.WriteEndElement();
            }
            return sb.ToString();
        }

        class StringWriterUtf8 : StringWriter
        {
            public StringWriterUtf8(StringBuilder sb) : base(sb) { }
            public override Encoding Encoding { get { return Encoding.UTF8; } }
        }
    }
}
