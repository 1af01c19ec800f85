/*
 * Checks a site for a newer version of the program and, when one exists, downloads an updater
 * executable and starts it elevated. UpdatelanleRia downloads a version text file into a freshly
 * emptied setup folder and compares it, through bUpdate and to_version, with the installed version
 * file in apppath. Only when the new version wins does it fetch the updater and start it through
 * OpenFile with the install path and the new version as arguments. Each failure along the way is
 * logged and rethrown; the method returns true once the updater has been started and false when no
 * update is needed.
 */
using System.Diagnostics;

using System;
using BrabeRix;
using System.Windows.Forms;
using System.IO;
using System.Threading;

namespace CefSharp.WinForms.Example.Gdoa
{
    public class UpdatelanleRiaBrowser
    {
        /// <summary>
        /// A single Process object, created in the constructor and reused by every OpenFile call.
        /// </summary>
        private Process process;

        private void OpenFile(string fileName, params string[] arguments)
        {
            try
            {
                process.StartInfo.FileName = fileName;
                // Each argument is wrapped in double quotes, and a trailing backslash is doubled
                // so it cannot escape the closing quote: apppath "C:\app\" and version "1.3.0"
                // become "C:\app\\" "1.3.0".
                process.StartInfo.Arguments = "\"" + string.Join("\" \"", Array.ConvertAll(arguments, a => a.EndsWith("\\") ? a + "\\" : a)) + "\"";
                process.StartInfo.Verb = "RunAs"; //以管理员身份运行
                process.StartInfo.CreateNoWindow = false; //可以创建新窗口
                process.Start();
            }
            catch
            {
                throw;
            }
        }
        public bool UpdatelanleRia(string apppath, string siteurl)
        {
            try
            {
                // Appends a missing trailing slash so the relative file paths below attach
                // directly to the site address.
                if (!siteurl.EndsWith("/")) siteurl += "/";
                string urlver = siteurl + "file/lanleRia_v/lanleRia_v.txt";
                string urlupdate = siteurl + "file/MyUpdate_v/MyUpdate.exe";

                //目录setup
                string dirsetup=Path.Combine(apppath, "setup");
                // The setup folder is wiped and recreated on every call, so leftovers from an
                // earlier run cannot be mistaken for this download.
                IO.delete_all_file_all(dirsetup);
                IO.create_dir(dirsetup);
               
               
                //文件:
                BrowserForm.writelog("0-下载" + urlver);
                string filever = Path.Combine(dirsetup, "lanleRia_v.txt");
                string fileupdate = Path.Combine(dirsetup, "MyUpdate.exe");
                IO.delete_file(filever);
                IO.delete_file(fileupdate);

                try {
                    //下载文件
                    DownLoad.DownloadFile(filever, urlver);
                    Application.DoEvents();
                    //验证下载文件是否成功
                    FileInfo f = new FileInfo(filever);
                    // An empty download counts as failure; a file that was never written makes
                    // FileInfo.Length throw, and that exception is rethrown as well.
                    if (f.Length < 1)
                    {
                        IO.delete_file(filever); throw new Exception("下载文件失败：");
                    }
                }catch(Exception e) {
                    throw (e);
                }

                string curver=Path.Combine(apppath, "lanleRia_v.txt");
                //比较判断是否要更新
                string newver = IO.read_file_utf8(filever);
                string oldver = IO.read_file_utf8(curver);
                // The downloaded version text is compared against the version file kept next to
                // the installed program.
                bool bu=bUpdate(newver,oldver);
                BrowserForm.writelog("bUpdate"+bu.ToString());
                if (bu)
                {
                    //下载文件
                    try
                    {
                        DownLoad.DownloadFile(fileupdate, urlupdate);
                        Application.DoEvents();
                        //验证下载文件是否成功
                        FileInfo f = new FileInfo(fileupdate);
                        if (f.Length < 1) {
                            IO.delete_file(fileupdate);
                            throw new Exception("下载文件失败："); 
                        }
                    }
                    catch (Exception e)
                    {
                        throw (e);
                    }
                    //加载MyUpdate.exe
                    Thread.Sleep(1000);
                   // The updater gets the install folder and the new version string, and this
                   // method returns true without waiting for the updater to finish.
                   if(!File.Exists(fileupdate)) throw (new Exception("缺少自动更新器MyUpdate.exe,请选菜单：“下载并安装”"));
                    OpenFile(fileupdate, new string[]{apppath,newver});
                    return true;
                }
                return false;
            }
            catch (Exception e)
            {
                BrowserForm.writelog("bug2.7.3.3ddlanleRia="+e.Message);
                throw (e);
            }
        }
       //比较是否要更新
        public bool bUpdate(string newver,string oldver)
        {
            try
            {
                bool ret=false;
                Version version1 = to_version(newver);
                Version version2 = to_version(oldver);
                // Update only when comparing the installed version with the new one gives a
                // negative value; an equal or larger result means no update.
                if (B_Comparer.VersionCompare(version2, version1) >= 0)
                {
                     ret=false;
                }
                else { ret=true;}
                return ret;
            }
            catch (Exception e)
            {
                throw e;
            }
        }
        public Version to_version(string ver)
        {
            try{
                // Null, empty or unparsable text such as "1.x" becomes new Version(), i.e. 0.0, so
                // a missing or garbled version file is compared as version 0.0 rather than
                // throwing.
                if(ver==null||ver.Length<1)return new Version();
                return new Version(ver);
            }catch{
                return new Version();
            }
        }
        public UpdatelanleRiaBrowser()
        {
            process = new Process();
        }

    }
    
}
