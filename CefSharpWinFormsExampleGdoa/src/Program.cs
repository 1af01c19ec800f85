/*
 * Starts the application. It reads the site settings file in the program folder and runs the
 * updater against the configured site. When the updater returns true the program exits; otherwise
 * the browser form opens.
 */
using System;
using System.IO;
using System.Windows.Forms;
using CefSharp.WinForms.Example.Gdoa;

namespace CefSharp.WinForms.Example
{
    public static class Program
    {
        //程序目录
        public static string apppath = AppDomain.CurrentDomain.BaseDirectory;
        //站点配置文件
        public const string settingfile = "GdoaSetting.txt";

        [STAThread]
        public static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            GdoaSetting setting = new GdoaSetting().initGdoaSettingFile(apppath, Path.Combine(apppath, settingfile));
            try
            {
                //有新版本时启动更新器后退出
                if (new UpdatelanleRiaBrowser().UpdatelanleRia(apppath, setting.getSiteZsrz().siteurl)) return;
            }
            catch (Exception e)
            {
                WriteLog("----Program.UpdatelanleRia-----" + e.Message);
            }
            Application.Run(new BrowserForm(setting));
        }

        public static void WriteLog(string msg)
        {
            BrowserForm.writelog(msg);
        }
    }
}
