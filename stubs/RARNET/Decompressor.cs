// Stands in for RARNET, the RAR extraction library that _chkfen_win's rar check uses
// (New Decompressor(archive).UnPackAll(folder)); the work is handed on to the SharpCompress package.
using System.IO;
using SharpCompress.Archives;
using SharpCompress.Common;

namespace RARNET
{
    /// <summary>
    /// Extracts an archive (RAR, and the other kinds SharpCompress reads) into a folder.
    /// </summary>
    public class Decompressor
    {
        private readonly string _archive;

        public Decompressor(string archive)
        {
            _archive = archive;
        }

        /// <summary>
        /// Writes every file of the archive under folder (made if missing), keeping the archive's
        /// folder paths and overwriting files already there.
        /// </summary>
        public void UnPackAll(string folder)
        {
            Directory.CreateDirectory(folder);
            using (IArchive archive = ArchiveFactory.Open(_archive))
            {
                foreach (IArchiveEntry entry in archive.Entries)
                {
                    if (!entry.IsDirectory)
                        entry.WriteToDirectory(folder, new ExtractionOptions { ExtractFullPath = true, Overwrite = true });
                }
            }
        }
    }
}
