/*
 * Downloads a URL to a local file synchronously, replacing that file, and lets any WebClient error
 * reach the caller.
 */
using System.Net;

namespace CefSharp.WinForms.Example.Gdoa
{
    public class DownLoad
    {
        //下载url到本地文件localFile
        public static void DownloadFile(string localFile, string url)
        {
            using (WebClient client = new WebClient())
            {
                client.DownloadFile(url, localFile);
            }
        }
    }
}
