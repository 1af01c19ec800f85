// Stands in for CefSharp's WinForms ChromiumWebBrowser (the Chromium renderer), which is not served here.
// No page is rendered: the control keeps the address it is given, the objects registered for the page,
// and records the scripts it is asked to run; it paints its address.
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace CefSharp.WinForms
{
    public class ChromiumWebBrowser : Control
    {
        public string Address { get; private set; }
        public Dictionary<string, object> RegisteredObjects { get; } = new Dictionary<string, object>();
        public List<string> ExecutedScripts { get; } = new List<string>();

        public ChromiumWebBrowser(string address)
        {
            Load(address);
        }

        public void Load(string url)
        {
            Address = url;
            Invalidate();
        }

        public void RegisterJsObject(string name, object objectToBind)
        {
            RegisteredObjects[name] = objectToBind;
        }

        public void ExecuteScriptAsync(string script)
        {
            lock (ExecutedScripts) ExecutedScripts.Add(script);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            TextRenderer.DrawText(e.Graphics, Address, Font, new Point(8, 8), ForeColor);
        }
    }
}
