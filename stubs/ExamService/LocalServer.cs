// Part of the stand-in for the exam web server (see LyywService.cs and ReceiveFile.cs): the
// HttpListener loop on 127.0.0.1 that both of its endpoints share.
using System;
using System.Net;
using System.Text;
using System.Threading;

namespace ExamService
{
    public abstract class LocalServer : IDisposable
    {
        readonly HttpListener _listener = new HttpListener();

        /// <summary>Listens at url's host and port (a 127.0.0.1 address).</summary>
        public void Start(string url)
        {
            var uri = new Uri(url);
            _listener.Prefixes.Add(string.Format("http://{0}:{1}/", uri.Host, uri.Port));
            _listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = _listener.GetContext(); } catch { return; }
                try { Answer(ctx); }
                catch (Exception ex) { try { Fail(ctx, ex.Message); } catch { } }
            }
        }

        protected abstract void Answer(HttpListenerContext ctx);

        protected abstract void Fail(HttpListenerContext ctx, string message);

        protected static void Send(HttpListenerContext ctx, int status, string contentType, string text)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(text);
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = contentType;
            ctx.Response.ContentLength64 = bytes.Length;
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
            ctx.Response.Close();
        }

        public void Dispose()
        {
            try { _listener.Stop(); _listener.Close(); } catch { }
        }
    }
}
