/*
 * Hosts a maximized browser window and stores the last constructed form in the static myfrm. The
 * constructor opens the home site from the setting and exposes a TCenter to page script as
 * tcenter. SetFromState toggles input, ShowResult passes results to the page, and writelog appends
 * timestamped lines to a log file.
 */
using System;
using System.IO;
using System.Web;
using System.Windows.Forms;
using BrabeRix;
using CefSharp.WinForms.Example.Gdoa;

namespace CefSharp.WinForms.Example
{
    public class BrowserForm : Form
    {
        public static BrowserForm myfrm;
        private static readonly object loglock = new object();
        public ChromiumWebBrowser browser;

        public BrowserForm(GdoaSetting setting)
        {
            myfrm = this;
            Text = "lanleRia";
            WindowState = FormWindowState.Maximized;
            //首页
            string url = GdoaSetting.getSiteSetUrl(Program.apppath, setting.getSiteHome().siteurl);
            browser = new ChromiumWebBrowser(url) { Dock = DockStyle.Fill };
            browser.RegisterJsObject("tcenter", new TCenter());
            Controls.Add(browser);
            writelog("----BrowserForm.open-----" + url);
        }

        //0:忙,窗口不接受输入;1:就绪
        public void SetFromState(int state)
        {
            // A call from another thread is posted to the UI thread and returns at once, because a
            // control may only be changed on its own thread.
            if (InvokeRequired) { BeginInvoke(new Action<int>(SetFromState), state); return; }
            Enabled = state == 1;
            Cursor = state == 0 ? Cursors.WaitCursor : Cursors.Default;
        }

        //把考试结果交给页面
        public void ShowResult(string result, string uspa)
        {
            // Both values are escaped for a JavaScript string literal, so quotes or line breaks in
            // them cannot end the single-quoted arguments.
            browser.ExecuteScriptAsync(string.Format("showResult('{0}','{1}')",
                HttpUtility.JavaScriptStringEncode(result), HttpUtility.JavaScriptStringEncode(uspa)));
        }

        public static void writelog(string msg)
        {
            lock (loglock)
            {
                IO.write_fileappen(Path.Combine(Program.apppath, "lanleRia.log"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss ") + msg);
            }
        }
    }
}
