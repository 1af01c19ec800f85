// Stands in for the exam web service (lyywservice.asmx) that testxml's proxy examser.lyywservice
// calls: an HttpListener on 127.0.0.1 answering its two SOAP 1.1 operations as Reference.vb
// declares them (namespace http://tempuri.org/, document/literal, wrapped).
using System;
using System.Data;
using System.IO;
using System.Net;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace ExamService
{
    /// <summary>
    /// GetFileNew(_filename, bs) stores bs under the file's name in Folder and answers True (False
    /// for an empty name or no data); checkpower(_info) answers a DataSet holding the rows of
    /// Powers whose first column equals _info.
    /// </summary>
    public class LyywService : LocalServer
    {
        const string Tns = "http://tempuri.org/";
        const string SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";
        public string Folder { get; }
        public DataSet Powers { get; } = new DataSet();

        public LyywService(string folder)
        {
            Folder = folder;
            Directory.CreateDirectory(folder);
        }

        protected override void Answer(HttpListenerContext ctx)
        {
            var doc = new XmlDocument();
            doc.Load(ctx.Request.InputStream);
            var ns = new XmlNamespaceManager(doc.NameTable);
            ns.AddNamespace("s", SoapNs);
            ns.AddNamespace("t", Tns);
            var call = (XmlElement)doc.SelectSingleNode("/s:Envelope/s:Body/*", ns);
            if (call == null || call.NamespaceURI != Tns) throw new InvalidOperationException("no SOAP call");
            Func<string, string> arg = name => call.SelectSingleNode("t:" + name, ns)?.InnerText;
            switch (call.LocalName)
            {
                case "GetFileNew":
                    bool saved = GetFileNew(arg("_filename"), arg("bs"));
                    Reply(ctx, "GetFileNew", w => w.WriteString(saved ? "true" : "false"));
                    break;
                case "checkpower":
                    DataSet ds = checkpower(arg("_info"));
                    Reply(ctx, "checkpower", w => ((IXmlSerializable)ds).WriteXml(w));
                    break;
                default:
                    throw new InvalidOperationException("unknown operation " + call.LocalName);
            }
        }

        bool GetFileNew(string filename, string base64)
        {
            if (string.IsNullOrEmpty(filename) || base64 == null) return false;
            string name = Path.GetFileName(filename.Replace('\\', '/'));
            File.WriteAllBytes(Path.Combine(Folder, name), Convert.FromBase64String(base64));
            return true;
        }

        DataSet checkpower(string info)
        {
            var result = new DataSet(Powers.DataSetName);
            foreach (DataTable table in Powers.Tables)
            {
                DataTable found = table.Clone();
                foreach (DataRow row in table.Rows)
                    if (table.Columns.Count > 0 && Convert.ToString(row[0]) == info) found.ImportRow(row);
                result.Tables.Add(found);
            }
            return result;
        }

        static void Reply(HttpListenerContext ctx, string op, Action<XmlWriter> result)
        {
            var sb = new StringBuilder();
            using (var w = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true }))
            {
                w.WriteStartElement("soap", "Envelope", SoapNs);
                w.WriteStartElement("soap", "Body", SoapNs);
                w.WriteStartElement(op + "Response", Tns);
                w.WriteStartElement(op + "Result", Tns);
                result(w);
                w.WriteEndElement();
                w.WriteEndElement();
                w.WriteEndElement();
                w.WriteEndElement();
            }
            Send(ctx, 200, sb.ToString());
        }

        protected override void Fail(HttpListenerContext ctx, string message)
        {
            string body = "<soap:Envelope xmlns:soap='" + SoapNs + "'><soap:Body><soap:Fault><faultcode>soap:Server</faultcode><faultstring>"
                + System.Security.SecurityElement.Escape(message ?? "") + "</faultstring></soap:Fault></soap:Body></soap:Envelope>";
            Send(ctx, 500, body);
        }

        static void Send(HttpListenerContext ctx, int status, string xml)
        {
            Send(ctx, status, "text/xml; charset=utf-8", "<?xml version=\"1.0\" encoding=\"utf-8\"?>" + xml);
        }
    }
}
