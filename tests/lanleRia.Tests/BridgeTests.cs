/*
 * Checks the path from the browser page into the exam client and back. The test builds a
 * BrowserForm from a setting holding only a home site and gets the TCenter object registered under
 * "tcenter". It passes encoded exam XML and an encoded address pair to showLinClient. It then
 * checks three results: the XML written to lanleRia.log, the single script run in the browser, and
 * that the form is enabled again.
 */
using System.IO;
using System.Linq;
using BrabeRix.Common;
using CefSharp.WinForms.Example;
using CefSharp.WinForms.Example.Gdoa;
using Xunit;

namespace lanleRia.Tests
{
    public class BridgeTests
    {
        [Fact]
        public void PageLaunchesTheExamAndGetsTheResult()
        {
            GdoaSetting setting = new GdoaSetting();
            setting.saveSiteMsg(new SiteMsg(1, "home", "http://127.0.0.1:1/home", ""));
            // The constructor both stores itself in the static myfrm and loads the home site's
            // URL.
            BrowserForm frm = new BrowserForm(setting);
            Assert.Same(frm, BrowserForm.myfrm);
            Assert.Equal("http://127.0.0.1:1/home", frm.browser.Address);

            //页面调用注册的TCenter
            TCenter center = (TCenter)frm.browser.RegisteredObjects["tcenter"];
            string linpa = Converter.to_str_encode_lin("<ks><ks_id>k_lanleRia</ks_id><params>s01,0,0</params><adr2></adr2><remoteaddr2></remoteaddr2></ks>");
            // The ● separates two addresses; the expected XML puts the first into remoteaddr2 and
            // the second into adr2.
            string surl = Converter.to_str_encode_lin("http://127.0.0.1:2/remote●http://127.0.0.1:3/adr");
            center.showLinClient(linpa, surl, "u 1&x");
            try
            {
                string log = File.ReadAllLines(Path.Combine(Program.apppath, "lanleRia.log"), System.Text.Encoding.GetEncoding("GB2312"))
                    .Last(l => l.Contains("----tmclassxml.WebClient-----"));
                // 14 is the length of "WebClient-----", so only the encoded XML after the marker
                // is decoded.
                string xml = Converter.to_str_decode_lin(log.Substring(log.IndexOf("WebClient-----") + 14));
                Assert.Equal("<ks><ks_id>k_lanleRia</ks_id><params>s01,0,0</params><adr2><![CDATA[http://127.0.0.1:3/adr]]></adr2><remoteaddr2><![CDATA[http://127.0.0.1:2/remote]]></remoteaddr2></ks>", xml);
                string script = Assert.Single(frm.browser.ExecutedScripts);
                Assert.StartsWith("showResult('", script);
                // The third argument "u 1&x" comes back URL-encoded, with the space as + and & as
                // %26.
                Assert.EndsWith("','u+1%26x')", script);
                Assert.True(frm.Enabled);
            }
            finally
            {
                //考试的临时文件夹
                foreach (string d in Directory.GetDirectories(testxml.fileoperate.gettempdir(), "k_lanleRia*"))
                    Directory.Delete(d, true);
            }
        }
    }
}
