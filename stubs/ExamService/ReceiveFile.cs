// Stands in for the exam server's upload handler receivefile.ashx, to which testxml's
// TranFile.UploadFile posts through GdoaWSLin.File.TransFile: an HttpListener on 127.0.0.1 that
// takes each chunk (one POST of raw bytes with the query fields transcode, sys, param, name,
// index, count, offset, size), puts the chunks together in order and stores the file.
using System;
using System.Collections.Specialized;
using System.IO;
using System.Net;

namespace ExamService
{
    /// <summary>
    /// Stores each uploaded file under its name (without folders) in Folder. Chunk index 0 starts
    /// the file again; each chunk is written at its offset; once the last chunk is in and the file
    /// holds size bytes it is stored and the reply is "name size"; an earlier chunk is answered
    /// "index/count". A chunk out of turn, a missing field or an incomplete file is answered with
    /// status 400 and nothing is stored. The query fields of the last request are in Last.
    /// </summary>
    public class ReceiveFile : LocalServer
    {
        readonly object _lock = new object();
        public string Folder { get; }
        public NameValueCollection Last { get; private set; }

        public ReceiveFile(string folder)
        {
            Folder = folder;
            Directory.CreateDirectory(folder);
        }

        protected override void Answer(HttpListenerContext ctx)
        {
            if (ctx.Request.HttpMethod != "POST" || !ctx.Request.Url.AbsolutePath.EndsWith("/receivefile.ashx", StringComparison.OrdinalIgnoreCase))
                Send(ctx, 404, "not found");
            else
                lock (_lock) Receive(ctx);
        }

        protected override void Fail(HttpListenerContext ctx, string message)
        {
            Send(ctx, 400, message);
        }

        void Receive(HttpListenerContext ctx)
        {
            NameValueCollection q = ctx.Request.QueryString;
            Last = q;
            string name = Path.GetFileName((q["name"] ?? "").Replace('\\', '/'));
            if (name == "") throw new InvalidDataException("no name");
            int index = int.Parse(q["index"]), count = int.Parse(q["count"]);
            long offset = long.Parse(q["offset"]), size = long.Parse(q["size"]);
            string part = Path.Combine(Folder, name + ".part");
            using (var fs = new FileStream(part, index == 0 ? FileMode.Create : FileMode.Open, FileAccess.Write))
            {
                if (offset != fs.Length) throw new InvalidDataException("chunk out of turn");
                fs.Position = offset;
                ctx.Request.InputStream.CopyTo(fs);
            }
            if (index < count - 1)
            {
                Send(ctx, 200, string.Format("{0}/{1}", index + 1, count));
                return;
            }
            if (new FileInfo(part).Length != size)
            {
                File.Delete(part);
                throw new InvalidDataException("incomplete file");
            }
            string stored = Path.Combine(Folder, name);
            File.Delete(stored);
            File.Move(part, stored);
            Send(ctx, 200, name + " " + size);
        }

        static void Send(HttpListenerContext ctx, int status, string text)
        {
            Send(ctx, status, "text/plain; charset=utf-8", text);
        }
    }
}
