/*
 * Static helpers that wrap System.IO to delete numbered upload files, create, copy, rename and
 * delete files and directories, read and write text in GB2312, UTF-8 or a chosen encoding, pick
 * the next numbered file name, build digit strings, and DES-encrypt or decrypt files. Many methods
 * catch every exception and return a default (0, false, "" or nothing), so callers often cannot
 * tell failure from an empty result. Other methods rethrow, including copy_file, copy_dir,
 * delete_all_file, DecryptFile_Key and DecryptFile_Key_lin. Most single-file removal goes through
 * delete_file(string). The in-place crypto methods write their output to the path from
 * get_file_tmpname, in the file's own directory, then copy it over the original in a finally
 * block.
 */
using BrabeRix.Common;
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace BrabeRix
{
    /// <summary>
    /// Holds only static methods and no fields, so calls share no state except files on disk,
    /// including the temporary path the crypto methods build.
    /// </summary>
    public class IO
    {
        /// <summary>
        /// 删除由多个操作产生指定路径下的历史文件
        /// </summary>
        /// <param name="uppath">搜索路径</param>
        /// <param name="fnamekey">搜索关键字</param>
        /// <param name="extension">扩展名</param>
        /// <param name="fs">搜索模式：默认搜索^_[0-9]$,1.搜索_[0-9]$</param>
        /// <returns>返回文件前缀最大数</returns>
        public static int DeleteOldFile(string uppath, string fnamekey, string extension, int fs = 0)
        {
            // Any exception, including a missing directory in GetFiles, lands in the catch and
            // returns 0, so 0 means both "nothing matched" and "failed"; files deleted before the
            // failure stay deleted.
            try
            {
                // Running maximum of the numbers parsed from deleted names; starting at 0 means a
                // suffix that converts to 0 or less never raises it.
                int mi_maxno = 0;
                DirectoryInfo ld_upfile = new DirectoryInfo(uppath);
                // An empty extension searches all files; otherwise a star is prefixed, so ".jpg"
                // becomes "*.jpg" and "jpg" becomes "*jpg", which also matches a name ending in
                // jpg with no dot before it.
                extension = extension == "" ? "*.*" : "*" + extension;
                FileInfo[] fs_upfile = ld_upfile.GetFiles(extension);
                foreach (var fileinfo in fs_upfile)
                {
                    // fs picks the matching rule; 1 selects the second case and every other value
                    // falls to the default case.
                    switch (fs)
                    {
                        default:
                            // The default rule needs the key plus an underscore at the start of
                            // the name, ignoring case: with key "Photo", "photo_3.jpg" matches but
                            // "myphoto_3.jpg" does not.
                            if (fileinfo.Name.ToLower().StartsWith(fnamekey.ToLower() + "_"))
                            {
                                // Replace strips every occurrence of key + "_", not only the
                                // prefix; for "photo_3.jpg" it leaves "3.jpg", and the text before
                                // the first dot, "3", is converted.
                                string lc_lastoldexpno = fileinfo.Name.ToLower().Replace(fnamekey.ToLower() + "_", "");
                                string[] ids_d = lc_lastoldexpno.Split(new char[] { '.' });
                                if (ids_d.Length > 0)
                                {
                                    int li_no = Converter.to_int_0(ids_d[0]);
                                    if (mi_maxno < li_no) mi_maxno = li_no;
                                }
                                // Each matching file is deleted whether or not its suffix produced
                                // a number, so the returned maximum only reports what was seen.
                                delete_file(fileinfo.FullName);
                            }
                            break;
                        case 1:
                            // Mode 1 accepts the key anywhere in the name, ignoring case, and
                            // takes the number after the last underscore: with key "doc",
                            // "mydoc_a_7.pdf" gives "7.pdf", then "7".
                            if (fileinfo.Name.ToLower().Contains(fnamekey.ToLower()))
                            {
                                var ms_fexppos1 = fileinfo.Name.LastIndexOf('_');
                                // A name that contains the key but no underscore is neither parsed
                                // nor deleted in this mode.
                                if (ms_fexppos1 >= 0)
                                {
                                    // Takes everything after the last underscore up to the end of
                                    // the name, extension included; the split below keeps only the
                                    // part before the first dot.
                                    var fname_exp = fileinfo.Name.Substring(ms_fexppos1 + 1, fileinfo.Name.Length - ms_fexppos1 - 1);
                                    string[] fexpairr = fname_exp.Split(new char[] { '.' });

                                    if (fexpairr.Length > 0)
                                    {
                                        int li_no = Converter.to_int_0(fexpairr[0]);
                                        if (mi_maxno < li_no) mi_maxno = li_no;
                                    }
                                    delete_file(fileinfo.FullName);
                                }
                            }
                            break;
                    }
                }
                // The largest suffix among the deleted files, or 0 when nothing matched.
                return mi_maxno;
            }
            catch
            {
                return 0;
            }
        }
        /// <summary>
        /// 删除由多个上传的文件组成的文件
        /// </summary>
        /// <param name="filePath">上传有多文件的路径</param>
        /// <param name="filter">搜索过滤</param>
        /// <returns>返回文件名后缀最大数</returns>
        public static int DeleteFiles(string filePath, string filter)
        {
            // A missing directory returns 0 quietly; other exceptions, from GetFiles or the
            // conversion, are not caught here and reach the caller.
            if (!Directory.Exists(filePath)) return 0;
            int mi_maxno = 0;
            DirectoryInfo ld_upfile = new DirectoryInfo(filePath);
            // filter goes straight to GetFiles, so wildcard matching follows the framework's
            // rules.
            FileInfo[] fi_loadfile = ld_upfile.GetFiles(filter);
            foreach (var item in fi_loadfile)
            {
                string[] ids_d = item.Name.Split(new char[] { '.' });
                // Only names containing a dot yield a number: "up_12.part.dat" splits into
                // "up_12", "part", "dat", and the number comes from the first piece.
                if (ids_d.Length >= 2)
                {
                    // The last underscore piece of the stem is converted, so "up_12" gives 12; a
                    // stem with no underscore, as in "5.dat", is converted whole.
                    string[] ids_e = ids_d[0].Split(new char[] { '_' });
                    if (ids_e.Length > 0)
                    {
                        var li_no = Converter.to_int(ids_e[ids_e.Length - 1]);
                        if (mi_maxno < li_no) mi_maxno = li_no;
                    }
                }
                // Every file matched by the filter is deleted, including names that contributed no
                // number.
                delete_file(item.FullName);
            }
            return mi_maxno;
        }

        /// <summary>
        /// 创建文件
        /// </summary>
        /// <param name="filename">文本</param>
        public static void create_file(string filename)
        {
            // Failures such as a locked file or a missing parent directory are swallowed, so on
            // return the file may or may not exist.
            try
            {
                // An existing file is removed first, so a successful call always leaves an empty
                // file.
                if (File.Exists(filename))
                {
                    File.Delete(filename);
                }
                FileStream fs = File.Create(filename);
                // File.Create returns an open stream; closing it releases the handle so later
                // writers can open the file.
                fs.Close();
            }
            catch
            {
            }
        }
        /// <summary>
        /// 复制文件
        /// </summary>
        /// <param name="sfile">文件来源</param>
        /// <param name="dfile">目的地址</param>
        /// <param name="b_replace">如果存在复制失败</param>
        public static void copy_file(string sfile, string dfile, bool b_replace)
        {
            try
            {
                // A missing source is reported with its path in the message rather than as the
                // framework's own exception.
                if (!File.Exists(sfile))
                {
                    throw (new Exception("复制文件不存在：" + sfile));
                }
                // The copy always overwrites an existing destination.
                File.Copy(sfile, dfile, true);
            }
            catch (Exception ex)
            {
                // Failures reach the caller; rename_file's fallback and copy_dir both depend on
                // this.
                throw ex;
            }
        }
        /// <summary>
        /// 文件重命名
        /// </summary>
        /// <param name="sfile">原文件名</param>
        /// <param name="dfile">修改后的文件名</param>
        public static void rename_file(string sfile, string dfile)
        {
            try
            {
                // File.Move will not overwrite, so an existing target is removed first;
                // delete_file swallows its own errors, so a target that cannot be deleted makes
                // Move fail and the fallback below runs.
                if (File.Exists(dfile))
                    delete_file(dfile);
                // If the move fails, for instance across volumes or on a locked file, the catch
                // copies and then deletes instead, and errors there are swallowed too.
                File.Move(sfile, dfile);
            }
            catch
            {
                //复制并删除原文件
                try
                {
                    // copy_file throws when the source is missing or the copy fails, which skips
                    // the delete below and leaves the source in place.
                    copy_file(sfile, dfile, true);
                    // The source is removed only after the copy has succeeded.
                    delete_file(sfile);
                }
                catch
                {
                }
            }
        }
        /// <summary>
        /// 文件夹重命名
        /// </summary>
        /// <param name="sdir">原文件夹名</param>
        /// <param name="ddir">修改后的文件夹名</param>
        public static void rename_dir(string sdir, string ddir)
        {
            try
            {
                // Failures such as an existing destination or a missing source are swallowed, so
                // the caller gets no signal.
                Directory.Move(sdir, ddir);
            }
            catch
            {

            }
        }



        /// <summary>
        /// 删除文件
        /// </summary>
        /// <param name="file_fullname">删除文件名包含绝对路径</param>
        public static bool delete_file(string file_fullname)
        {
            try
            {
                // A missing file counts as success; true means only that no exception occurred.
                if (File.Exists(file_fullname)) File.Delete(file_fullname);
                return true;
            }
            catch
            {
                // false when the delete raised, for example on a file in use or a read-only file;
                // callers within this class ignore the result.
                return false;
            }
        }


        /// <summary>
        /// 删除文件(img_ss_n.IMG 用于缩略图删除)
        /// </summary>
        /// <param name="file_fullname">删除文件名包含绝对路径</param>
        /// <param name="oplen">_n的数量</param>
        public static void delete_imagefile(string file_fullname, int oplen)
        {
            try
            {
                // Works on names shaped like prefix parts joined by underscores plus one
                // extension, for example "img_ss_3.jpg".
                FileInfo fi = new FileInfo(file_fullname);
                string fn = fi.Name;
                string[] pas = fn.Split(new char[] { '.' });
                // The name must contain exactly one dot, otherwise nothing is deleted.
                if (pas.Length == 2)
                {
                    string[] nspas = pas[0].Split(new char[] { '_' });
                    // oplen must equal the number of underscore parts in the stem: "img_ss_3" has
                    // three, so only oplen 3 acts on it.
                    if (nspas.Length == oplen)
                    {
                        // With more than one part the last part is taken as a variant index and
                        // the whole family is removed; with a single part only the given file is
                        // deleted.
                        if (oplen > 1)
                        {
                            string prefix = "";
                            for (int i = 0; i < oplen - 1; i++)
                            {
                                // Joins every part except the last with underscores: "img", "ss"
                                // becomes "img_ss".
                                prefix += prefix == "" ? nspas[i] : "_" + nspas[i];
                            }
                            // GetExtension keeps the dot, giving ".jpg", so the candidates below
                            // are "img_ss_0.jpg" through "img_ss_9.jpg".
                            string ex = Path.GetExtension(fn);
                            // Only indexes 0 to 9 are tried, in the given file's directory; a file
                            // such as "img_ss_12.jpg" would not be among them.
                            for (int i = 0; i <= 9; i++)
                            {
                                string f = Path.Combine(fi.Directory.FullName, prefix + "_" + i + ex);
                                delete_file(f);
                            }
                        }
                        else
                        {
                            delete_file(file_fullname);
                        }
                    }
                }
            }
            catch
            {

            }
        }
        /// <summary>
        /// 文件删除，根据文件名前缀删除文件
        /// </summary>
        /// <param name="file_dir_path">文件夹路径</param>
        /// <param name="namestart">文件名前缀</param>
        public static void delete_file(string file_dir_path, string namestart)
        {
            // A missing directory makes GetFiles throw, and that exception is swallowed.
            try
            {
                DirectoryInfo fldd = new DirectoryInfo(file_dir_path);
                // Matches files whose names start with namestart and contain a dot, following the
                // framework's wildcard rules; only the top level is searched.
                FileInfo[] fs = fldd.GetFiles(namestart + "*.*");
                foreach (var item in fs)
                {
                    delete_file(item.FullName);
                }
            }
            catch
            {

            }
        }


        /// <summary>
        /// 把文字写入文本文件（GB2312）
        /// </summary>
        /// <param name="filename">文件名</param>
        /// <param name="txt">文本</param>
        public static void write_file(string filename, string txt)
        {
            // The old file is deleted first because FileMode.OpenOrCreate does not truncate:
            // without the delete, shorter new text would leave the tail of the old content behind.
            if (File.Exists(filename))
            {
                try
                {
                    File.Delete(filename);
                }
                catch
                {
                }
            }
            // Write failures are swallowed, so the caller cannot tell whether the text reached the
            // disk.
            try
            {
                FileStream fs = new FileStream(filename, FileMode.OpenOrCreate, FileAccess.Write);
                StreamWriter sw = new StreamWriter(fs, Encoding.GetEncoding("GB2312"));
                sw.Flush();
                sw.Write(txt);
                sw.Flush();
                // Closing the writer also closes the FileStream it wraps, releasing the file.
                sw.Close();
            }
            catch
            {

            }
        }

        /// <summary>
        /// 把文字写入文本文件（utf-8）
        /// </summary>
        /// <param name="filename">文件名</param>
        /// <param name="txt">文本</param>
        public static void write_file_utf8(string filename, string txt)
        {
            // Deleted first for the same reason as in write_file: OpenOrCreate keeps old bytes
            // past the end of the new text.
            if (File.Exists(filename))
            {
                try
                {
                    File.Delete(filename);
                }
                catch
                {
                }
            }
            try
            {
                FileStream fs = new FileStream(filename, FileMode.OpenOrCreate, FileAccess.Write);
                // Encoding.UTF8 makes the writer put a byte order mark at the start of the new
                // file; read_file_utf8 and readfile detect and drop it when reading.
                StreamWriter sw = new StreamWriter(fs, Encoding.UTF8);
                sw.Flush();
                sw.Write(txt);
                sw.Flush();
                sw.Close();
            }
            catch
            {

            }
        }
        /// <summary>
        /// 把文字写入文本文件
        /// </summary>
        /// <param name="filename">文件名</param>
        /// <param name="msg">文本</param>
        /// <param name="encoding">编码</param>
        public static void write_file(string filename, string msg, Encoding encoding)
        {
            // Deleted first so that OpenOrCreate starts from an empty file and no old bytes remain
            // after the new text.
            if (File.Exists(filename))
            {
                try
                {
                    File.Delete(filename);
                }
                catch
                {
                }
            }
            try
            {
                FileStream fs = new FileStream(filename, FileMode.OpenOrCreate, FileAccess.Write);
                // The caller's encoding decides both the bytes written and whether a byte order
                // mark is put at the start.
                StreamWriter sw = new StreamWriter(fs, encoding);
                sw.Flush();
                sw.Write(msg);
                sw.Flush();
                sw.Close();
            }
            catch
            {

            }
        }


        /// <summary>
        /// 以GB2312编码在文本文件后面添加字符
        /// </summary>
        /// <param name="filename">文件名</param>
        /// <param name="msg">文本</param>
        public static void write_fileappen(string filename, string msg)
        {
            try
            {
                // FileMode.Append creates the file when it is missing and positions at its end, so
                // earlier content is kept.
                FileStream fs = new FileStream(filename, FileMode.Append, FileAccess.Write);
                StreamWriter sw = new StreamWriter(fs, Encoding.GetEncoding("GB2312"));
                sw.Flush();
                // WriteLine adds a line terminator after each message, so repeated calls produce
                // one line per message.
                sw.WriteLine(msg);
                sw.Flush();
                sw.Close();
            }
            catch
            {

            }

        }
        /// <summary>
        /// 读取文本内容
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        public static string readfile(string filename, Encoding encoding)
        {
            // A missing file returns "", but there is no try, so errors such as a locked file
            // propagate to the caller.
            if (File.Exists(filename))
            {
                string content = "";
                // The file's existence was just checked, so OpenOrCreate with read access normally
                // just opens it.
                FileStream fs = new FileStream(filename, FileMode.OpenOrCreate, FileAccess.Read);
                // StreamReader detects byte order marks by default, so a file starting with a
                // Unicode BOM is decoded by that BOM instead of by the given encoding.
                StreamReader sr = new StreamReader(fs, encoding);
                content = sr.ReadToEnd();
                sr.Close();
                fs.Close();
                return content;
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// 读取txt
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        public static string read_file(string filename)
        {
            // Same as readfile with GB2312: a missing file returns "", and read errors are not
            // caught.
            if (File.Exists(filename))
            {
                string content = "";
                FileStream fs = new FileStream(filename, FileMode.OpenOrCreate, FileAccess.Read);
                StreamReader sr = new StreamReader(fs, Encoding.GetEncoding("GB2312"));
                content = sr.ReadToEnd();
                sr.Close();
                fs.Close();
                return content;
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// 读取utf-8 txt
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        public static string read_file_utf8(string filename)
        {
            // Read errors are not caught and reach the caller.
            if (File.Exists(filename))
            {
                string content = "";
                FileStream fs = new FileStream(filename, FileMode.OpenOrCreate, FileAccess.Read);
                StreamReader sr = new StreamReader(fs, Encoding.UTF8);
                content = sr.ReadToEnd();
                sr.Close();
                fs.Close();
                return content;
            }
            else
            {
                // A missing file returns "{}" rather than "", so a caller that parses the result
                // as JSON gets an empty object.
                return "{}";
            }
        }
        /// <summary>
        /// 根据目录创建在创建相对部分目录
        /// </summary>
        /// <param name="path"></param>
        /// <param name="create_dir"></param>
        /// <returns></returns>
        public static bool create_dir(ref string path, string create_dir)
        {
            try
            {
                // Acts only when the base directory exists; otherwise it returns false and leaves
                // path unchanged.
                if (Directory.Exists(path))
                {
                    string d = Path.Combine(path, create_dir);
                    if (!Directory.Exists(d))
                    {
                        Directory.CreateDirectory(d);
                        // On success path is rewritten to the child, whether it was just created
                        // or already existed, so the caller continues inside it.
                        path = d;
                        return true;
                    }
                    else
                    {
                        path = d;
                        return true;
                    }
                }
            }
            catch
            {
                // Creation failures such as access denied return false, and path keeps its old
                // value.
                return false;
            }
            return false;
        }

        /// <summary>
        /// 创建文件夹
        /// </summary>
        /// <param name="path">文件夹命名</param>
        /// <returns>文件是否正确创建</returns>
        public static bool create_dir(string path)
        {
            try
            {
                // CreateDirectory also creates any missing parents, and an existing directory also
                // returns true, so true means the directory exists now.
                if (!Directory.Exists(path))
                {
                    Directory.CreateDirectory(path);
                    return true;
                }
                return true;
            }
            catch
            {
                // false on an invalid path or a permission error.
                return false;
            }
        }
        /// <summary>
        /// 删除文件夹
        /// </summary>
        /// <param name="path">文件路径</param>
        public static void delete_dir(string path)
        {
            try
            {
                // Without the recursive flag Directory.Delete fails on a non-empty directory, and
                // that failure is swallowed, so the contents must be removed first, as
                // delete_all_file_all and delete_all do.
                if (Directory.Exists(path)) Directory.Delete(path);
            }
            catch
            {

            }
        }
        /// <summary>
        /// 拷贝文件转载路径
        /// </summary>
        /// <param name="spath">文件源路径</param>
        /// <param name="dpath">拷贝目的路径</param>
        public static void copy_dir(string spath, string dpath)
        {
            try
            {
                // A missing source is reported by message; every failure in this method reaches
                // the caller.
                if (!Directory.Exists(spath))
                    throw (new Exception("文件夹不存在"));
                // create_dir's result is not checked; if the destination cannot be created, the
                // copies below throw instead.
                create_dir(dpath);
                DirectoryInfo dirInfo = new DirectoryInfo(spath);
                DirectoryInfo[] subdir = dirInfo.GetDirectories();
                // Subdirectories are copied first, depth first, then the files of this level.
                foreach (DirectoryInfo subDirectory in subdir)
                {
                    try
                    {
                        string subDirectoryFullname = Path.Combine(dpath, subDirectory.Name);
                        create_dir(subDirectoryFullname);
                        copy_dir(subDirectory.FullName, subDirectoryFullname);
                    }
                    catch
                    {
                        // Any failure inside a subtree reaches the caller as this one generic
                        // exception, without the path that failed.
                        throw (new Exception("复制文件夹出错"));
                    }
                }
                FileInfo[] fileInfos = dirInfo.GetFiles();
                foreach (FileInfo file in fileInfos)
                {
                    string filedfile = Path.Combine(dpath, file.Name);
                    // Existing destination files are overwritten by copy_file, and a failure on
                    // one file stops the copy of the rest.
                    copy_file(file.FullName, filedfile, true);
                }
            }
            catch (Exception e)
            {
                throw e;
            }
        }
        /// <summary>
        /// 删除目录下的所以文件
        /// </summary>
        /// <param name="path">路径</param>
        public static void delete_all_file(string path)
        {
            try
            {
                DirectoryInfo dir = new DirectoryInfo(path);
                // A missing directory returns quietly; only files at the top level are removed and
                // subdirectories stay.
                if (!dir.Exists) return;
                FileInfo[] fileInfos = dir.GetFiles();

                foreach (var item in fileInfos)
                {
                    // delete_file swallows per-file errors, so locked files remain without an
                    // exception; only errors from listing the directory are rethrown.
                    delete_file(item.FullName);
                }

            }
            catch (Exception e)
            {
                throw e;
            }
        }
        /// <summary>
        /// 删除目录下的所以文件包含文件夹
        /// </summary>
        /// <param name="path">路径</param>
        public static void delete_all_file_all(string path)
        {
            try
            {
                // A missing directory returns at once; every other failure is swallowed, so the
                // caller gets no result.
                if (!Directory.Exists(path))
                    return;
                DirectoryInfo dir = new DirectoryInfo(path);
                FileInfo[] fileInfos = dir.GetFiles();
                foreach (var item in fileInfos)
                {
                    // Files of this level go first, because the non-recursive delete_dir at the
                    // end only succeeds on an empty directory.
                    delete_file(item.FullName);
                }
                DirectoryInfo[] dirInfos = dir.GetDirectories();
                foreach (var item in dirInfos)
                {
                    try
                    {
                        // The recursive call empties and removes the child; Delete(true) then
                        // removes whatever it left, and errors per child are swallowed so the
                        // remaining siblings are still processed.
                        delete_all_file_all(item.FullName);
                        if (item.Exists) item.Delete(true);

                    }
                    catch
                    { }
                }

                // Finally removes the directory itself, which sets this method apart from
                // delete_all_file; it stays if anything inside could not be deleted.
                delete_dir(path);

            }
            catch
            {

            }
        }

        /// <summary>
        /// 删除指定文件夹的文件与目录
        /// </summary>
        /// <param name="path"></param>
        public static void delete_all(string path)
        {
            try
            {
                // Removes the directory's files, then each subdirectory recursively, then the
                // directory itself; failures are swallowed.
                if (!Directory.Exists(path))
                    return;
                DirectoryInfo dir = new DirectoryInfo(path);
                FileInfo[] fileInfos = dir.GetFiles();
                foreach (var item in fileInfos)
                {
                    delete_file(item.FullName);
                }
                DirectoryInfo[] dirInfos = dir.GetDirectories();
                foreach (var item in dirInfos)
                {
                    try
                    {
                        delete_all(item.FullName);
                        // Delete(true) removes anything the recursive pass left, and a failure on
                        // one child does not stop the rest.
                        if (item.Exists) item.Delete(true);

                    }
                    catch
                    { }
                }

                // delete_dir only succeeds once the directory is empty, so it depends on the two
                // loops above.
                delete_dir(path);
            }
            catch
            {

            }
        }


        /// <summary>
        /// 获取目录下最大的序列编码
        /// </summary>
        /// <param name="path">目录路径</param>
        /// <param name="head">前缀</param>
        /// <param name="ext">扩展名</param>
        /// <returns>不存在返回head+"1"+ext</returns>
        public static string max_filename(string path, string head, string ext)
        {
            DirectoryInfo dir = new DirectoryInfo(path);
            // A missing directory is created, so the search below runs on an empty directory and
            // the result is head + "1" + ext.
            if (!dir.Exists)
                create_dir(dir.FullName);

            // Only files whose names end with ext are considered.
            FileInfo[] fileInfos = dir.GetFiles("*" + ext);
            int maxnum = 0;
            foreach (var item in fileInfos)
            {
                int num = 0;
                try
                {
                    // Lowercases the name and strips every occurrence of head and ext, then parses
                    // the rest: with head "rpt" and ext ".txt", "RPT7.txt" gives "7"; "other.txt"
                    // gives "other", which throws and counts as 0.
                    num = Convert.ToInt32(item.Name.ToLower().Replace(head.ToLower(), "").Replace(ext.ToLower(), ""));
                }
                catch
                {
                    num = 0;
                }
                if (maxnum < num) maxnum = num;
            }
            // One more than the largest number found: with rpt3.txt and rpt7.txt present the
            // result is "rpt8.txt", keeping head's own case.
            maxnum++;
            return head + maxnum.ToString() + ext;
        }



        /// <summary>
        /// 获取随机数
        /// </summary>
        /// <param name="n">创建个数</param>
        /// <returns></returns>
        public static string RandomNum(int n)
        {
            // Splitting on commas gives a lookup table of the digit strings "0" to "9".
            const string chars = "0,1,2,3,4,5,6,7,8,9";
            string[] stuff = chars.Split(new char[] { ',' });
            String code = "";
            /// 除了随机数逐位生成以外另加保证不会生成重复的号段
            int Rnum = -1;
            Random rad = new Random();

            // Produces n digits; n of 0 or less returns "".
            for (int i = 1; i < n + 1; i++)
            {
                if (Rnum != -1)
                {
                    // From the second digit on, a new generator is seeded from the loop index, the
                    // previous digit and the current tick count.
                    rad = new Random((i * Rnum * unchecked((int)DateTime.Now.Ticks)));// 保证生成的快速随机数的有效性 
                }
                int t = rad.Next(10);
                // Draws again until the digit differs from the previous one, so adjacent digits
                // never repeat: "1212" can occur, "11" cannot.
                while (Rnum != -1 && Rnum == t)
                {
                    t = rad.Next(10);// 如果生成同用重复，重新抽取这一位，这样可以保证不会有重复的随机数 
                }
                Rnum = t;
                code += stuff[t];
            }
            return code;
        }


        #region 文件加密
        /// <summary>
        /// 文件加密
        /// </summary>
        /// <param name="filePath"></param>
        /// <returns></returns>
        public static bool EncryptFile_Key(string filePath, string key)
        {
            // The output is written to a temporary file in the same directory and copied over the
            // original in the finally block.
            string tmpfile = get_file_tmpname(filePath);
            try
            {
                //创建DES加密类实例
                DESCryptoServiceProvider desCrypt = new DESCryptoServiceProvider();

                //打开文件
                FileStream fs = File.OpenRead(filePath);
                // The whole file is read into memory, with its length cast to int.
                byte[] fileBytes = new byte[fs.Length];
                //读取文件
                fs.Read(fileBytes, 0, (int)fs.Length);
                fs.Close();

                //设置Key和IV
                byte[] buffer = System.Text.Encoding.Default.GetBytes(key);
                // SHA-1 of the key text (system default encoding) gives 20 bytes: bytes 0 to 7
                // become the DES key and bytes 8 to 15 the IV, and the last 4 are not used.
                SHA1 sha1 = new SHA1Managed();
                byte[] sha1Cod = sha1.ComputeHash(buffer);
                byte[] key2 = new byte[8];
                byte[] iv2 = new byte[8];
                for (int i = 0; i < 8; i++)
                    key2[i] = sha1Cod[i];
                for (int i = 8; i < 16; i++)
                    iv2[i - 8] = sha1Cod[i];
                // DES with the provider's defaults, CBC mode and PKCS7 padding, so output is the
                // input length rounded up to a multiple of 8 with one extra block when already
                // aligned: 20 bytes become 24, 16 become 24.
                desCrypt.Key = key2;
                desCrypt.IV = iv2;
                MemoryStream memStream = new MemoryStream();
                CryptoStream encrStream = new CryptoStream(memStream, desCrypt.CreateEncryptor(), CryptoStreamMode.Write);

                encrStream.Write(fileBytes, 0, fileBytes.Length);
                // FlushFinalBlock pads and writes the last block; without it the end of the data
                // would be missing from memStream.
                encrStream.FlushFinalBlock();

                //重新写入加密后的文件
                fs = File.OpenWrite(tmpfile);
                foreach (byte b in memStream.ToArray())
                {
                    fs.WriteByte(b);
                }
                fs.Close();
                encrStream.Close();
                memStream.Close();
                fs.Dispose();
                encrStream.Dispose();
                memStream.Dispose();
                return true;
            }
            catch
            {
                // Any failure returns false, and the finally block still runs.
                return false;
            }
            finally
            {
                try
                {
                    // Runs on success and on failure: if the temporary file was never written,
                    // Copy throws, the exception is swallowed and the original file is untouched.
                    File.Copy(tmpfile, filePath, true);
                    File.Delete(tmpfile);
                }
                catch
                {
                }
            }
        }
        /// <summary>
        /// 文件解密
        /// </summary>
        /// <param name="filefullname"></param>
        /// <returns></returns>
        public static bool DecryptFile_Key(string filefullname, string key)
        {
            // Uses the same SHA-1 derivation as EncryptFile_Key, so only the same key text
            // restores the file.
            string tmpfile = get_file_tmpname(filefullname);
            try
            {
                //创建DES加密类实例
                DESCryptoServiceProvider desCrypt = new DESCryptoServiceProvider();

                //打开文件
                FileStream fs = File.OpenRead(filefullname);
                byte[] fileBytes = new byte[fs.Length];
                //读取文件
                fs.Read(fileBytes, 0, (int)fs.Length);
                fs.Close();

                //设置Key和IV
                byte[] buffer = System.Text.Encoding.Default.GetBytes(key);
                SHA1 sha1 = new SHA1Managed();
                byte[] sha1Cod = sha1.ComputeHash(buffer);
                byte[] key2 = new byte[8];
                byte[] iv2 = new byte[8];
                for (int i = 0; i < 8; i++)
                    key2[i] = sha1Cod[i];
                for (int i = 8; i < 16; i++)
                    iv2[i - 8] = sha1Cod[i];
                desCrypt.Key = key2;
                desCrypt.IV = iv2;
                MemoryStream memStream = new MemoryStream();
                CryptoStream encrStream = new CryptoStream(memStream, desCrypt.CreateDecryptor(), CryptoStreamMode.Write);

                encrStream.Write(fileBytes, 0, fileBytes.Length);
                // On decryption FlushFinalBlock checks and strips the padding; a wrong key or
                // damaged input usually fails here with a CryptographicException.
                encrStream.FlushFinalBlock();

                //重新写入解密后的文件
                fs = File.OpenWrite(tmpfile);
                foreach (byte b in memStream.ToArray())
                {
                    fs.WriteByte(b);
                }
                fs.Close();
                encrStream.Close();
                memStream.Close();
                fs.Dispose();
                encrStream.Dispose();
                memStream.Dispose();
                return true;
            }
            catch (Exception ex)
            {
                // Unlike EncryptFile_Key, failures are rethrown, yet the finally block below still
                // runs first.
                throw ex;
            }
            finally
            {
                try
                {
                    File.Copy(tmpfile, filefullname, true);
                    File.Delete(tmpfile);
                }
                catch (Exception ex)
                {
                    // If the temporary file is missing, Copy throws here, and an exception thrown
                    // from a finally block replaces the one already in flight, so the caller sees
                    // this one.
                    throw ex;
                }
            }
        }

        public static bool EncryptFile_Key_lin(string filePath, string key)
        {
            string tmpfile = get_file_tmpname(filePath);
            try
            {
                //创建DES加密类实例
                DESCryptoServiceProvider desCrypt = new DESCryptoServiceProvider();

                //打开文件
                FileStream fs = File.OpenRead(filePath);
                byte[] fileBytes = new byte[fs.Length];
                //读取文件
                fs.Read(fileBytes, 0, (int)fs.Length);
                fs.Close();

                //设置Key和IV
                desCrypt.Key = System.Text.Encoding.ASCII.GetBytes(key);
                // Because the key is not hashed here, files from this method and from
                // EncryptFile_Key cannot be decrypted with each other's counterpart, even for the
                // same key text.
                desCrypt.IV = System.Text.Encoding.ASCII.GetBytes(key);
                MemoryStream memStream = new MemoryStream();
                CryptoStream encrStream = new CryptoStream(memStream, desCrypt.CreateEncryptor(), CryptoStreamMode.Write);

                encrStream.Write(fileBytes, 0, fileBytes.Length);
                encrStream.FlushFinalBlock();

                //重新写入加密后的文件
                fs = File.OpenWrite(tmpfile);
                foreach (byte b in memStream.ToArray())
                {
                    fs.WriteByte(b);
                }
                fs.Close();
                encrStream.Close();
                memStream.Close();
                fs.Dispose();
                encrStream.Dispose();
                memStream.Dispose();
                return true;
            }
            catch
            {
                // Returns false on any failure, including a key of the wrong length.
                return false;
            }
            finally
            {
                try
                {
                    File.Copy(tmpfile, filePath, true);
                    File.Delete(tmpfile);
                }
                catch
                {
                }
            }
        }
        public static bool DecryptFile_Key_lin(string filefullname, string key)
        {
            string tmpfile = get_file_tmpname(filefullname);
            try
            {
                //创建DES加密类实例
                DESCryptoServiceProvider desCrypt = new DESCryptoServiceProvider();

                //打开文件
                FileStream fs = File.OpenRead(filefullname);
                byte[] fileBytes = new byte[fs.Length];
                //读取文件
                fs.Read(fileBytes, 0, (int)fs.Length);
                fs.Close();

                //设置Key和IV
                desCrypt.Key = System.Text.Encoding.ASCII.GetBytes(key);
                desCrypt.IV = System.Text.Encoding.ASCII.GetBytes(key);

                MemoryStream memStream = new MemoryStream();
                CryptoStream encrStream = new CryptoStream(memStream, desCrypt.CreateDecryptor(), CryptoStreamMode.Write);

                encrStream.Write(fileBytes, 0, fileBytes.Length);
                encrStream.FlushFinalBlock();

                //重新写入解密后的文件
                fs = File.OpenWrite(tmpfile);
                foreach (byte b in memStream.ToArray())
                {
                    fs.WriteByte(b);
                }
                fs.Close();
                encrStream.Close();
                memStream.Close();
                fs.Dispose();
                encrStream.Dispose();
                memStream.Dispose();
                return true;
            }
            catch (Exception ex)
            {
                // Failures are rethrown after the finally block has tried to copy the temporary
                // file over the original.
                throw ex;
            }
            finally
            {
                try
                {
                    File.Copy(tmpfile, filefullname, true);
                    File.Delete(tmpfile);
                }
                catch (Exception ex)
                {
                    throw ex;
                }
            }
        }

        /// <summary>
        /// 文件加密
        /// </summary>
        /// <param name="filePath"></param>
        /// <returns></returns>
        public static bool EncryptFile(string filePath)
        {
            // In-place encryption with the same steps as EncryptFile_Key, but without a key
            // parameter.
            string tmpfile = get_file_tmpname(filePath);
            try
            {
                //创建DES加密类实例
                DESCryptoServiceProvider desCrypt = new DESCryptoServiceProvider();

                //打开文件
                FileStream fs = File.OpenRead(filePath);
                byte[] fileBytes = new byte[fs.Length];
                //读取文件
                fs.Read(fileBytes, 0, (int)fs.Length);
                fs.Close();

                //设置Key和IV
                byte[] buffer = System.Text.Encoding.Default.GetBytes("FILE_KEY_PLACEHOLDER");
                // Key and IV come from the same SHA-1 split over a text fixed in the code, so
                // every file encrypted here uses one key, and the DecryptFile overloads,
                // DecryptFile2Str and DecryptFile2Stream reverse it.
                SHA1 sha1 = new SHA1Managed();
                byte[] sha1Cod = sha1.ComputeHash(buffer);
                byte[] key2 = new byte[8];
                byte[] iv2 = new byte[8];
                for (int i = 0; i < 8; i++)
                    key2[i] = sha1Cod[i];
                for (int i = 8; i < 16; i++)
                    iv2[i - 8] = sha1Cod[i];
                desCrypt.Key = key2;
                desCrypt.IV = iv2;
                MemoryStream memStream = new MemoryStream();
                CryptoStream encrStream = new CryptoStream(memStream, desCrypt.CreateEncryptor(), CryptoStreamMode.Write);

                encrStream.Write(fileBytes, 0, fileBytes.Length);
                encrStream.FlushFinalBlock();

                //重新写入加密后的文件
                fs = File.OpenWrite(tmpfile);
                foreach (byte b in memStream.ToArray())
                {
                    fs.WriteByte(b);
                }
                fs.Close();
                encrStream.Close();
                memStream.Close();

                return true;
            }
            catch
            {
                // Failure returns false; the finally block only overwrites the original when the
                // temporary file exists.
                return false;
            }
            finally
            {
                try
                {
                    File.Copy(tmpfile, filePath, true);
                    File.Delete(tmpfile);
                }
                catch
                {
                }
            }
        }
        /// <summary>
        /// 文件加密
        /// </summary>
        /// <param name="filePath">加密文件全名</param>
        /// <param name="savePath">加密后另存文件全名</param>
        /// <returns></returns>
        public static bool EncryptFile(string filePath, string savePath)
        {
            //创建DES加密类实例
            DESCryptoServiceProvider desCrypt = new DESCryptoServiceProvider();

            //打开文件
            FileStream fs = File.OpenRead(filePath);
            // There is no try here, so failures reach the caller, and true is returned only when
            // every step finished.
            byte[] fileBytes = new byte[fs.Length];
            //读取文件
            fs.Read(fileBytes, 0, (int)fs.Length);
            // The input is fully read before savePath is opened, so savePath may equal filePath
            // and the file is still encrypted correctly.
            fs.Close();

            //设置Key和IV
            byte[] buffer = System.Text.Encoding.Default.GetBytes("FILE_KEY_PLACEHOLDER");
            SHA1 sha1 = new SHA1Managed();
            byte[] sha1Cod = sha1.ComputeHash(buffer);
            byte[] key2 = new byte[8];
            byte[] iv2 = new byte[8];
            for (int i = 0; i < 8; i++)
                key2[i] = sha1Cod[i];
            for (int i = 8; i < 16; i++)
                iv2[i - 8] = sha1Cod[i];
            desCrypt.Key = key2;
            desCrypt.IV = iv2;
            MemoryStream memStream = new MemoryStream();
            CryptoStream encrStream = new CryptoStream(memStream, desCrypt.CreateEncryptor(), CryptoStreamMode.Write);

            encrStream.Write(fileBytes, 0, fileBytes.Length);
            encrStream.FlushFinalBlock();

            //重新写入加密后的文件
            fs = File.Create(savePath);
            foreach (byte b in memStream.ToArray())
            {
                fs.WriteByte(b);
            }
            fs.Close();
            encrStream.Close();
            memStream.Close();

            return true;
        }
        /// <summary>
        /// 文件解密
        /// </summary>
        /// <param name="filePath">解密文件全名</param>
        /// <param name="savePath">解密后另存文件全名</param>
        /// <returns></returns>
        public static bool DecryptFile(string filePath, string savePath)
        {
            // Any failure returns false, and savePath may not have been created.
            try
            {
                //创建DES加密类实例
                DESCryptoServiceProvider desCrypt = new DESCryptoServiceProvider();

                //打开文件
                FileStream fs = File.OpenRead(filePath);
                byte[] fileBytes = new byte[fs.Length];
                //读取文件
                fs.Read(fileBytes, 0, (int)fs.Length);
                fs.Close();

                //设置Key和IV
                byte[] buffer = System.Text.Encoding.Default.GetBytes("FILE_KEY_PLACEHOLDER");
                SHA1 sha1 = new SHA1Managed();
                byte[] sha1Cod = sha1.ComputeHash(buffer);
                byte[] key2 = new byte[8];
                byte[] iv2 = new byte[8];
                for (int i = 0; i < 8; i++)
                    key2[i] = sha1Cod[i];
                for (int i = 8; i < 16; i++)
                    iv2[i - 8] = sha1Cod[i];
                desCrypt.Key = key2;
                desCrypt.IV = iv2;
                MemoryStream memStream = new MemoryStream();
                CryptoStream encrStream = new CryptoStream(memStream, desCrypt.CreateDecryptor(), CryptoStreamMode.Write);

                encrStream.Write(fileBytes, 0, fileBytes.Length);
                // A wrong key or damaged ciphertext usually fails the padding check here, and the
                // catch turns that into false.
                encrStream.FlushFinalBlock();

                //重新写入解密后的文件
                fs = File.Create(savePath);
                foreach (byte b in memStream.ToArray())
                {
                    fs.WriteByte(b);
                }
                fs.Close();
                encrStream.Close();
                memStream.Close();
            }
            catch
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// 文件解密
        /// </summary>
        /// <param name="filefullname"></param>
        /// <returns></returns>
        public static bool DecryptFile(string filefullname)
        {
            // In-place decryption: the plaintext goes to the temporary file and the finally block
            // copies it over the encrypted file.
            string tmpfile = get_file_tmpname(filefullname);
            try
            {
                //创建DES加密类实例
                DESCryptoServiceProvider desCrypt = new DESCryptoServiceProvider();

                //打开文件
                FileStream fs = File.OpenRead(filefullname);
                byte[] fileBytes = new byte[fs.Length];
                //读取文件
                fs.Read(fileBytes, 0, (int)fs.Length);
                fs.Close();

                //设置Key和IV
                byte[] buffer = System.Text.Encoding.Default.GetBytes("FILE_KEY_PLACEHOLDER");
                SHA1 sha1 = new SHA1Managed();
                byte[] sha1Cod = sha1.ComputeHash(buffer);
                byte[] key2 = new byte[8];
                byte[] iv2 = new byte[8];
                for (int i = 0; i < 8; i++)
                    key2[i] = sha1Cod[i];
                for (int i = 8; i < 16; i++)
                    iv2[i - 8] = sha1Cod[i];
                desCrypt.Key = key2;
                desCrypt.IV = iv2;
                MemoryStream memStream = new MemoryStream();
                CryptoStream encrStream = new CryptoStream(memStream, desCrypt.CreateDecryptor(), CryptoStreamMode.Write);

                encrStream.Write(fileBytes, 0, fileBytes.Length);
                encrStream.FlushFinalBlock();

                //重新写入解密后的文件
                fs = File.OpenWrite(tmpfile);
                foreach (byte b in memStream.ToArray())
                {
                    fs.WriteByte(b);
                }
                fs.Close();
                encrStream.Close();
                memStream.Close();

          

                return true;
            }
            catch 
            {

                // Returns false; if the temporary file was never written, the copy in the finally
                // block fails quietly and the encrypted file stays as it was.
                return false;
            }
            finally
            {
                try
                {
                    File.Copy(tmpfile, filefullname, true);
                    File.Delete(tmpfile);
                }
                catch
                {
                }
            }
        }
        /// <summary>
        /// 文件解密
        /// </summary>
        /// <param name="filefullname"></param>
        /// <returns></returns>
        public static string DecryptFile2Str(string filefullname)
        {
            // Decrypts only in memory; nothing is written to disk.
            string tmpfile = get_file_tmpname(filefullname);
            try
            {
                //创建DES加密类实例
                DESCryptoServiceProvider desCrypt = new DESCryptoServiceProvider();

                //打开文件
                FileStream fs = File.OpenRead(filefullname);
                byte[] fileBytes = new byte[fs.Length];
                //读取文件
                fs.Read(fileBytes, 0, (int)fs.Length);
                fs.Close();

                //设置Key和IV
                byte[] buffer = System.Text.Encoding.Default.GetBytes("FILE_KEY_PLACEHOLDER");
                SHA1 sha1 = new SHA1Managed();
                byte[] sha1Cod = sha1.ComputeHash(buffer);
                byte[] key2 = new byte[8];
                byte[] iv2 = new byte[8];
                for (int i = 0; i < 8; i++)
                    key2[i] = sha1Cod[i];
                for (int i = 8; i < 16; i++)
                    iv2[i - 8] = sha1Cod[i];
                desCrypt.Key = key2;
                desCrypt.IV = iv2;
                MemoryStream memStream = new MemoryStream();
                CryptoStream encrStream = new CryptoStream(memStream, desCrypt.CreateDecryptor(), CryptoStreamMode.Write);

                encrStream.Write(fileBytes, 0, fileBytes.Length);
                encrStream.FlushFinalBlock();
                byte[] bytes = memStream.ToArray();
                // The plaintext is decoded as UTF-8; a byte order mark in it is not stripped and
                // becomes a leading U+FEFF character.
                string strjson = System.Text.Encoding.UTF8.GetString(bytes);
                encrStream.Close();
                memStream.Close();
                return strjson;
            }
            catch
            {
                // "" on any failure, so an empty plaintext and a failed decryption look the same
                // to the caller.
                return "";
            }
            finally
            {
            }
        }

        /// <summary>
        /// 文件解密
        /// </summary>
        /// <param name="filefullname"></param>
        /// <returns></returns>
        public static MemoryStream DecryptFile2Stream(string filefullname)
        {
            // Decrypts only in memory and returns null on failure, so callers must check for null
            // before reading.
            string tmpfile = get_file_tmpname(filefullname);
            try
            {
                //创建DES加密类实例
                DESCryptoServiceProvider desCrypt = new DESCryptoServiceProvider();

                //打开文件
                FileStream fs = File.OpenRead(filefullname);
                byte[] fileBytes = new byte[fs.Length];
                //读取文件
                fs.Read(fileBytes, 0, (int)fs.Length);
                fs.Close();

                //设置Key和IV
                byte[] buffer = System.Text.Encoding.Default.GetBytes("FILE_KEY_PLACEHOLDER");
                SHA1 sha1 = new SHA1Managed();
                byte[] sha1Cod = sha1.ComputeHash(buffer);
                byte[] key2 = new byte[8];
                byte[] iv2 = new byte[8];
                for (int i = 0; i < 8; i++)
                    key2[i] = sha1Cod[i];
                for (int i = 8; i < 16; i++)
                    iv2[i - 8] = sha1Cod[i];
                desCrypt.Key = key2;
                desCrypt.IV = iv2;
                MemoryStream memStream = new MemoryStream();
                CryptoStream encrStream = new CryptoStream(memStream, desCrypt.CreateDecryptor(), CryptoStreamMode.Write);

                encrStream.Write(fileBytes, 0, fileBytes.Length);
                encrStream.FlushFinalBlock();
                // Closing the CryptoStream also closes memStream, but ToArray still works on a
                // closed MemoryStream.
                encrStream.Close();
                memStream.Close();

                // The bytes are copied into a new open stream positioned at 0, which the caller
                // owns and should dispose.
                return new MemoryStream(memStream.ToArray());
            }
            catch
            {
                return null;
            }
            finally
            {
            }
        }
        #endregion
        /// <summary>
        /// Returns a path with a constant file name in the same directory as the given file, so the
        /// in-place crypto methods write their output beside the original before copying it back.
        /// </summary>
        public static string get_file_tmpname(string filefullname)
        {
            FileInfo f = new FileInfo(filefullname);
            string tmpfile = Path.Combine(f.DirectoryName, "G0fFD9UoEnGz8klzv.tmp");
            return tmpfile;
        }
    }
}
