/*
 * Checks UpdatelanleRiaBrowser against a local HTTP server that stands in for the update site. The
 * server answers from a path-to-bytes dictionary, so the test can change the remote version or
 * remove it between calls. The updater is a small program compiled in the test that writes its
 * arguments to ran.txt. That shows whether it was downloaded, placed and started with the right
 * arguments.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using CefSharp.WinForms.Example.Gdoa;
using Microsoft.CSharp;
using Xunit;

namespace lanleRia.Tests
{
    public class UpdateTests
    {
        //本机静态HTTP站点,代替更新站点
        private static HttpListener Serve(Dictionary<string, byte[]> files, out string site)
        {
            // Binding to port 0 lets the system pick a free port; the probe is stopped so
            // HttpListener can take the same port.
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            site = "http://127.0.0.1:" + port + "/";
            HttpListener http = new HttpListener();
            http.Prefixes.Add(site);
            http.Start();
            new Thread(() =>
            {
                while (http.IsListening)
                {
                    try
                    {
                        HttpListenerContext c = http.GetContext();
                        byte[] body;
                        // The request's absolute path is the dictionary key; unknown paths get 404
                        // with no body.
                        if (!files.TryGetValue(c.Request.Url.AbsolutePath, out body)) c.Response.StatusCode = 404;
                        else c.Response.OutputStream.Write(body, 0, body.Length);
                        c.Response.Close();
                    }
                    catch { }
                }
            }) { IsBackground = true }.Start();
            return http;
        }

        [Fact]
        public void DownloadsComparesAndStartsTheUpdater()
        {
            // The space in the folder name checks that the app path reaches the updater as one
            // argument.
            string app = Path.Combine(Path.GetTempPath(), "lanleRia " + Path.GetRandomFileName());
            Directory.CreateDirectory(app);
            File.WriteAllText(Path.Combine(app, "lanleRia_v.txt"), "1.2.0");
            //更新器:把参数写到自己旁边的ran.txt后退出
            string updater = Path.Combine(app, "upd.exe");
            CompilerResults cr = new CSharpCodeProvider().CompileAssemblyFromSource(
                new CompilerParameters { GenerateExecutable = true, OutputAssembly = updater },
                "class U{static void Main(string[] a){System.IO.File.WriteAllText(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory,\"ran.txt\"),string.Join(\"|\",a));}}");
            Assert.Empty(cr.Errors);
            Dictionary<string, byte[]> files = new Dictionary<string, byte[]>
            {
                ["/file/lanleRia_v/lanleRia_v.txt"] = System.Text.Encoding.UTF8.GetBytes("1.2.0"),
                ["/file/MyUpdate_v/MyUpdate.exe"] = File.ReadAllBytes(updater)
            };
            string site;
            HttpListener http = Serve(files, out site);
            try
            {
                UpdatelanleRiaBrowser u = new UpdatelanleRiaBrowser();
                // The remote version equals the local 1.2.0, so the call returns false. Only the
                // version file is downloaded into setup, not the updater.
                Assert.False(u.UpdatelanleRia(app, site));
                Assert.True(File.Exists(Path.Combine(app, "setup", "lanleRia_v.txt")));
                Assert.False(File.Exists(Path.Combine(app, "setup", "MyUpdate.exe")));

                files["/file/lanleRia_v/lanleRia_v.txt"] = System.Text.Encoding.UTF8.GetBytes("1.10.0");
                // The call returns true for 1.10.0 against 1.2.0, so versions must be compared by
                // number: as plain strings, "1.10.0" sorts before "1.2.0". The trailing slash is
                // also dropped here to show that both site forms work.
                Assert.True(u.UpdatelanleRia(app, site.TrimEnd('/')));
                string ran = Path.Combine(app, "setup", "ran.txt");
                // The updater runs on its own, so the test polls for ran.txt for up to 100 × 100
                // ms, about 10 seconds.
                for (int i = 0; i < 100 && !File.Exists(ran); i++) Thread.Sleep(100);
                // ran.txt appears in setup because the updater writes next to itself; args joined
                // by | give exactly the app path and the new version.
                Assert.Equal(app + "|1.10.0", File.ReadAllText(ran));

                files.Remove("/file/lanleRia_v/lanleRia_v.txt");
                // Without the version file the server answers 404, and the update call throws
                // instead of returning false.
                Assert.ThrowsAny<Exception>(() => u.UpdatelanleRia(app, site));
            }
            finally { http.Stop(); }
        }
    }
}
