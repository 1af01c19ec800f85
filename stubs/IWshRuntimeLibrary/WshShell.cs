// Stands in for IWshRuntimeLibrary, the COM interop of Windows Script Host that _chkfen_win uses to
// read a shortcut's target (New WshShell().CreateShortcut(path).TargetPath). Only reading is
// provided: the target is read from the .lnk file itself (the Shell Link binary format).
using System;
using System.IO;
using System.Text;

namespace IWshRuntimeLibrary
{
    public interface IWshShortcut
    {
        /// <summary>The path the shortcut points at; empty when the file does not exist yet.</summary>
        string TargetPath { get; }
    }

    public class WshShell
    {
        /// <summary>
        /// Opens the shortcut at path. A file that is there is read at once and must be a shell
        /// link, or InvalidDataException is thrown; a path with no file gives an empty target.
        /// </summary>
        public IWshShortcut CreateShortcut(string path)
        {
            return new Shortcut(File.Exists(path) ? ReadTarget(path) : "");
        }

        private class Shortcut : IWshShortcut
        {
            public Shortcut(string target) { TargetPath = target; }
            public string TargetPath { get; private set; }
        }

        private const uint HasLinkTargetIDList = 0x1, HasLinkInfo = 0x2, HasName = 0x4, HasRelativePath = 0x8, IsUnicode = 0x80;

        /// <summary>
        /// The target from the LinkInfo structure (local base path, or network share name, plus the
        /// common path suffix, the Unicode forms when present); without LinkInfo, the relative
        /// path of the string data taken against the shortcut's folder.
        /// </summary>
        private static string ReadTarget(string path)
        {
            byte[] b = File.ReadAllBytes(path);
            if (b.Length < 0x4C || BitConverter.ToUInt32(b, 0) != 0x4C || b[4] != 0x01 || b[5] != 0x14 || b[6] != 0x02)
                throw new InvalidDataException("not a shell link: " + path);
            uint flags = BitConverter.ToUInt32(b, 0x14);
            int pos = 0x4C;
            if ((flags & HasLinkTargetIDList) != 0)
                pos += 2 + BitConverter.ToUInt16(b, pos);
            if ((flags & HasLinkInfo) != 0)
            {
                int info = pos;
                int headerSize = BitConverter.ToInt32(b, info + 4);
                uint infoFlags = BitConverter.ToUInt32(b, info + 8);
                string basePath = "", suffix = "";
                if (headerSize >= 0x24)
                {
                    int baseU = BitConverter.ToInt32(b, info + 0x1C), suffixU = BitConverter.ToInt32(b, info + 0x20);
                    if ((infoFlags & 1) != 0 && baseU > 0) basePath = Unicode(b, info + baseU);
                    if (suffixU > 0) suffix = Unicode(b, info + suffixU);
                }
                if (suffix == "")
                    suffix = Ansi(b, info + BitConverter.ToInt32(b, info + 0x18));
                if ((infoFlags & 1) != 0 && basePath == "")
                    basePath = Ansi(b, info + BitConverter.ToInt32(b, info + 0x10));
                if ((infoFlags & 2) != 0 && basePath == "")
                {
                    int net = info + BitConverter.ToInt32(b, info + 0x14);
                    basePath = Ansi(b, net + BitConverter.ToInt32(b, net + 8));
                    if (suffix != "" && !basePath.EndsWith("\\")) basePath += "\\";
                }
                return basePath + suffix;
            }
            if ((flags & HasRelativePath) == 0) return "";
            bool unicode = (flags & IsUnicode) != 0;
            if ((flags & HasName) != 0) pos += 2 + BitConverter.ToUInt16(b, pos) * (unicode ? 2 : 1);
            int count = BitConverter.ToUInt16(b, pos);
            string relative = unicode ? Encoding.Unicode.GetString(b, pos + 2, count * 2) : Encoding.Default.GetString(b, pos + 2, count);
            return Path.Combine(Path.GetDirectoryName(Path.GetFullPath(path)), relative);
        }

        private static string Ansi(byte[] b, int at)
        {
            int end = Array.IndexOf(b, (byte)0, at);
            return Encoding.Default.GetString(b, at, end - at);
        }

        private static string Unicode(byte[] b, int at)
        {
            int end = at;
            while (b[end] != 0 || b[end + 1] != 0) end += 2;
            return Encoding.Unicode.GetString(b, at, end - at);
        }
    }
}
