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
        private Process process;

        private void OpenFile(string fileName, params string[] arguments)
        {
            try
            {
                process.StartInfo.FileName = fileName;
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
                if (!siteurl.EndsWith("/")) siteurl += "/";
                string urlver = siteurl + "file/lanleRia_v/lanleRia_v.txt";
                string url2 = siteurl + "file/MyUpdate_v/MyUpdate.exe";

                //目录setup
                string dir1=Path.Combine(apppath, "setup");
                IO.delete_all_file_all(dir1);
                IO.create_dir(dir1);
               
               
                //文件:
                BrowserForm.writelog("0-下载" + urlver);
                string filever = Path.Combine(dir1, "lanleRia_v.txt");
                string fileupdate = Path.Combine(dir1, "MyUpdate.exe");
                IO.delete_file(filever);
                IO.delete_file(fileupdate);

                try {
                    //下载文件
                    DownLoad.DeownloadFile(filever, urlver);
                    Application.DoEvents();
                    //验证下载文件是否成功
                    FileInfo f = new FileInfo(filever);
                    if (f.Length < 1)
                    {
                        IO.delete_file(filever); throw new Exception("下载文件失败：");
                    }
                }catch(Exception e) {
                    throw (e);
                }

                string curver=Path.Combine(apppath, "lanleRia_v.txt");
                //比较判断是否要更新
                string new1 = IO.read_file_utf8(filever);
                string old2 = IO.read_file_utf8(curver);
                bool bu=bUpdate(new1,old2);
                BrowserForm.writelog("bUpdate"+bu.ToString());
                if (bu)
                {
                    //下载文件
                    try
                    {
                        DownLoad.DeownloadFile(fileupdate, url2);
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
                    string myupdate = Path.Combine(dir1, "MyUpdate.exe");
                   if(!File.Exists(myupdate)) throw (new Exception("缺少自动更新器MyUpdate.exe,请选菜单：“下载并安装”"));
                    OpenFile(myupdate, new string[]{apppath,new1});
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
        public bool bUpdate(string new1,string old2)
        {
            try
            {
                bool ret=false;
                Version version1 = to_version(new1);
                Version version2 = to_version(old2);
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
                if(ver==null||ver.Length<1)return new Version();
                Version ret = new Version(ver);
                return ret;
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
