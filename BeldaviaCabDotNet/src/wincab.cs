/*
 * Wraps a cabinet compressor and decompressor behind a license check. cab_compressor walks a
 * folder tree with get_filelist and then hands the list to doFciTest, which feeds each file to a
 * CabCompressor. cab_decompressor checks that the cabinet and target folder exist before doFdiTest
 * extracts the cabinet. Both entry points first write the static destinationDirectory. SetCabInfo
 * copies that field into the cabinet path, and the static extraction handlers prepend it to every
 * entry name, so it must be set before either test method runs. Compression progress accumulates
 * into a ProgressState passed as UserData, while extraction is steered by handlers whose Result
 * values tell the decompressor to skip, open or finish each file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Licensing;
using TextResources;

namespace Beldavia.CabDotNet {
    public sealed class wincab {
        /// <summary>
        /// Set once in the constructor; every public operation checks it first and returns its
        /// failure value when it is false.
        /// </summary>
        private bool isLicensed;
        private string licenseCode = "";
        /// <summary>
        /// Static, so every instance and every static handler sees the last value written.
        /// cab_compressor and cab_decompressor overwrite it before each run, and the extraction
        /// handlers prepend it to entry names by plain concatenation.
        /// </summary>
        public static string destinationDirectory = StringTable.Get(3274);
        /// <summary>
        /// Applied to every file added by the doFciTest overloads.
        /// </summary>
        private static FciCompression compressionType = FciCompression.MsZip;

        /// <summary>
        /// The raw code is kept in licenseCode; only the encoded form decides isLicensed, by exact
        /// comparison with a StringTable entry.
        /// </summary>
        public wincab(string code) {
            licenseCode = code;
            code = EncodeCode(code);
            if (code.Equals(StringTable.Get(2014))) {
                isLicensed = true;
                return;
            }
            isLicensed = false;
        }

        /// <summary>
        /// Any failure while converting or encoding is swallowed and becomes an empty string, which
        /// the constructor then compares like any other result. Trailing whitespace is trimmed
        /// first, so codes that differ only there encode alike.
        /// </summary>
        private string EncodeCode(object code) {
            try {
                return CodeEncoder.Encode(StringTable.Get(2298), Convert.ToString(code).TrimEnd());
            } catch {
                return "";
            }
        }

        /// <summary>
        /// Returns -1 when unlicensed, 0 when an exception reaches this method or the cabinet
        /// could not be written, and 1 otherwise.
        /// </summary>
        public int cab_compressor(string comp_path, string save_filename) {
            if (!isLicensed) {
                return -1;
            }
            List<cabfileclass> files = new List<cabfileclass>();
            // Runs before the try block, so an exception while listing files leaves this method
            // instead of producing 0. Passing comp_path as both root and start folder makes every
            // entry's pathname relative to comp_path.
            get_filelist(comp_path, comp_path, ref files);
            try {
                FileInfo saveFile = new FileInfo(save_filename);
                string directory = saveFile.DirectoryName;
                // Ensures the folder ends with the StringTable.Get(2322) separator string, because
                // SetCabInfo passes destinationDirectory on as the cabinet path.
                if (!directory.EndsWith(StringTable.Get(2322))) {
                    directory += StringTable.Get(2322);
                }
                // Must be written before doFciTest, since SetCabInfo reads it to decide where the
                // cabinet is written.
                destinationDirectory = directory;
                if (!doFciTest(files, saveFile.Name)) {
                    return 0;
                }
                return 1;
            } catch {
                return 0;
            }
        }

        /// <summary>
        /// Returns -1 when unlicensed, -2 when the cabinet or target folder is missing, 0 on an
        /// exception or a failed extraction, and 1 otherwise. The target folder is never created.
        /// </summary>
        public int cab_decompressor(string cab_fullname, string savepath) {
            try {
                if (!isLicensed) {
                    return -1;
                }
                if (!File.Exists(cab_fullname)) {
                    return -2;
                }
                if (!Directory.Exists(savepath)) {
                    return -2;
                }
                FileInfo cabFile = new FileInfo(cab_fullname);
                // The separator is appended because decomp_NotifyCopyFile and
                // decomp_NotifyCloseFile build output paths by concatenating this folder with the
                // stored entry name.
                destinationDirectory = savepath;
                if (!destinationDirectory.EndsWith(StringTable.Get(2322))) {
                    destinationDirectory += StringTable.Get(2322);
                }
                if (!doFdiTest(cabFile.FullName)) {
                    return 0;
                }
                return 1;
            } catch {
                return 0;
            }
        }

        /// <summary>
        /// Recursively appends one entry per file under com_path, visiting a folder's files before
        /// its subfolders; a missing folder adds nothing. filename keeps the full path. pathname is
        /// the file's folder lowercased, with every occurrence of the lowercased sourcepath
        /// removed, then one character cut from each end when that end matches the separator
        /// string. A file directly in sourcepath therefore gets an empty pathname and is stored
        /// under its bare name. The list is only appended to, so entries from earlier calls stay in
        /// front.
        /// </summary>
        public void get_filelist(string sourcepath, string com_path, ref List<cabfileclass> filelist) {
            DirectoryInfo directory = new DirectoryInfo(com_path);
            if (directory.Exists) {
                foreach (FileInfo file in directory.GetFiles()) {
                    cabfileclass entry = new cabfileclass();
                    entry.filename = file.FullName;
                    entry.pathname = file.FullName.Substring(0, file.FullName.Length - file.Name.Length).ToLower().Replace(sourcepath.ToLower(), "");
                    if (entry.pathname.StartsWith(StringTable.Get(2322))) {
                        entry.pathname = entry.pathname.Substring(1, entry.pathname.Length - 1);
                    }
                    if (entry.pathname.EndsWith(StringTable.Get(2322))) {
                        entry.pathname = entry.pathname.Substring(0, entry.pathname.Length - 1);
                    }
                    filelist.Add(entry);
                }
                foreach (DirectoryInfo subDirectory in directory.GetDirectories()) {
                    get_filelist(sourcepath, subDirectory.FullName, ref filelist);
                }
            }
        }

        /// <summary>
        /// Compresses the listed paths into the cabinet named by StringTable.Get(2350) in
        /// destinationDirectory, storing each file under its bare name, so same-named files from
        /// different folders get the same stored name. An entry equal to the StringTable.Get(2328)
        /// marker closes the current folder instead of adding a file. Any exception is written to
        /// the console and makes the result false.
        /// </summary>
        public bool doFciTest(List<string> filelist) {
            if (!isLicensed) {
                return false;
            }
            // A fresh state per call keeps the running totals printed by cabComp_FileAdded
            // specific to this run.
            ProgressState state = new ProgressState();
            state.compressedTotal = 0;
            state.uncompressedTotal = 0;
            bool success = true;
            CabCompressor compressor = new CabCompressor();
            try {
                try {
                    SetCabInfo(compressor);
                    compressor.UserData = state;
                    compressor.NextCabinet += new NextCabinetEventHandler(cabComp_NextCabinet);
                    compressor.FilePlaced += new FilePlacedEventHandler(cabComp_FilePlaced);
                    compressor.FileAdded += new ProgressEventHandler(cabComp_FileAdded);
                    compressor.FolderComplete += new ProgressEventHandler(cabComp_FolderComplete);
                    compressor.CabinetComplete += new ProgressEventHandler(cabComp_CabinetComplete);
                    foreach (string file in filelist) {
                        if (file == StringTable.Get(2328)) {
                            compressor.FlushFolder();
                        } else {
                            string nameInCab = Path.GetFileName(file);
                            compressor.AddFile(file, nameInCab, false, compressionType);
                        }
                    }
                    // Finishes the cabinet still being built once every entry has been added.
                    compressor.FlushCabinet();
                } catch (Exception ex) {
                    Console.WriteLine(ex);
                    success = false;
                }
            } finally {
                // Disposal runs on success and failure alike, after the inner catch has already
                // recorded the outcome.
                compressor.Dispose();
            }
            return success;
        }

        /// <summary>
        /// Same as the first overload, but writes to the cabinet named cabname and prefixes every
        /// stored name with one shared pathname and the separator string; an empty pathname keeps
        /// bare names.
        /// </summary>
        public bool doFciTest(List<string> filelist, string pathname, string cabname) {
            if (!isLicensed) {
                return false;
            }
            ProgressState state = new ProgressState();
            state.compressedTotal = 0;
            state.uncompressedTotal = 0;
            bool success = true;
            CabCompressor compressor = new CabCompressor();
            try {
                try {
                    SetCabInfo(compressor, cabname);
                    compressor.UserData = state;
                    compressor.NextCabinet += new NextCabinetEventHandler(cabComp_NextCabinet);
                    compressor.FilePlaced += new FilePlacedEventHandler(cabComp_FilePlaced);
                    compressor.FileAdded += new ProgressEventHandler(cabComp_FileAdded);
                    compressor.FolderComplete += new ProgressEventHandler(cabComp_FolderComplete);
                    compressor.CabinetComplete += new ProgressEventHandler(cabComp_CabinetComplete);
                    foreach (string file in filelist) {
                        if (file == StringTable.Get(2328)) {
                            compressor.FlushFolder();
                        } else {
                            string nameInCab = Path.GetFileName(file);
                            if (pathname.Length > 0) {
                                nameInCab = pathname + StringTable.Get(2322) + nameInCab;
                            }
                            compressor.AddFile(file, nameInCab, false, compressionType);
                        }
                    }
                    compressor.FlushCabinet();
                } catch (Exception ex) {
                    Console.WriteLine(ex);
                    success = false;
                }
            } finally {
                compressor.Dispose();
            }
            return success;
        }

        /// <summary>
        /// Variant used by cab_compressor, where each entry carries its own relative folder so the
        /// cabinet keeps the tree layout. For example, pathname sub with file a.txt is stored as
        /// sub, the separator string, then a.txt. Marker entries are recognised by their filename.
        /// </summary>
        public bool doFciTest(List<cabfileclass> filelist, string cabname) {
            if (!isLicensed) {
                return false;
            }
            ProgressState state = new ProgressState();
            state.compressedTotal = 0;
            state.uncompressedTotal = 0;
            bool success = true;
            CabCompressor compressor = new CabCompressor();
            try {
                try {
                    SetCabInfo(compressor, cabname);
                    compressor.UserData = state;
                    compressor.NextCabinet += new NextCabinetEventHandler(cabComp_NextCabinet);
                    compressor.FilePlaced += new FilePlacedEventHandler(cabComp_FilePlaced);
                    compressor.FileAdded += new ProgressEventHandler(cabComp_FileAdded);
                    compressor.FolderComplete += new ProgressEventHandler(cabComp_FolderComplete);
                    compressor.CabinetComplete += new ProgressEventHandler(cabComp_CabinetComplete);
                    foreach (cabfileclass file in filelist) {
                        if (file.filename == StringTable.Get(2328)) {
                            compressor.FlushFolder();
                        } else {
                            string nameInCab = Path.GetFileName(file.filename);
                            if (file.pathname.Length > 0) {
                                nameInCab = file.pathname + StringTable.Get(2322) + nameInCab;
                            }
                            compressor.AddFile(file.filename, nameInCab, false, compressionType);
                        }
                    }
                    compressor.FlushCabinet();
                } catch (Exception ex) {
                    Console.WriteLine(ex);
                    success = false;
                }
            } finally {
                compressor.Dispose();
            }
            return success;
        }

        /// <summary>
        /// Fixes the cabinet layout: no reserved header, folder or data bytes, numbering that
        /// starts at cabinet 1 and disk 0, and a size limit of int.MaxValue. The cabinet goes to
        /// destinationDirectory as read at the moment of this call.
        /// </summary>
        private static void SetCabInfo(CabCompressor compressor) {
            compressor.CabInfo.MaxCabinetSize = int.MaxValue;
            compressor.CabInfo.MaxFolderSize = 900000;
            compressor.CabInfo.HeaderReserve = 0;
            compressor.CabInfo.FolderReserve = 0;
            compressor.CabInfo.DataReserve = 0;
            compressor.CabInfo.CabinetNumber = 1;
            compressor.CabInfo.DiskNumber = 0;
            compressor.CabInfo.SetId = 12345;
            compressor.CabInfo.DiskName = StringTable.Get(2334);
            compressor.CabInfo.CabPath = destinationDirectory;
            compressor.CabInfo.CabName = StringTable.Get(2350);
        }

        /// <summary>
        /// Same settings, except that the caller supplies the cabinet name.
        /// </summary>
        private static void SetCabInfo(CabCompressor compressor, string cabName) {
            compressor.CabInfo.MaxCabinetSize = int.MaxValue;
            compressor.CabInfo.MaxFolderSize = 900000;
            compressor.CabInfo.HeaderReserve = 0;
            compressor.CabInfo.FolderReserve = 0;
            compressor.CabInfo.DataReserve = 0;
            compressor.CabInfo.CabinetNumber = 1;
            compressor.CabInfo.DiskNumber = 0;
            compressor.CabInfo.SetId = 12345;
            compressor.CabInfo.DiskName = StringTable.Get(2334);
            compressor.CabInfo.CabPath = destinationDirectory;
            compressor.CabInfo.CabName = cabName;
        }

        /// <summary>
        /// Builds follow-on cabinet names by inserting the cabinet number into the
        /// StringTable.Get(2382) format string.
        /// </summary>
        private static string FormatCabName(int cabinetNumber) {
            return string.Format(StringTable.Get(2382), cabinetNumber);
        }

        /// <summary>
        /// Called when the compressor needs another cabinet; naming it from its number and setting
        /// Result to true lets compression continue.
        /// </summary>
        public static void cabComp_NextCabinet(object sender, NextCabinetEventArgs e) {
            e.CabInfo.CabName = FormatCabName(e.CabInfo.CabinetNumber);
            e.Result = true;
        }

        /// <summary>
        /// Reports each file as it is placed in a cabinet, with an extra line when the file
        /// continues from a previous cabinet; Result 0 signals success to the compressor.
        /// </summary>
        public static void cabComp_FilePlaced(object sender, FilePlacedEventArgs e) {
            Console.WriteLine(StringTable.Get(2400), e.FileName, e.FileSize, e.CabInfo.CabName);
            if (e.Continuation) {
                Console.WriteLine(StringTable.Get(2498));
            }
            e.Result = 0;
        }

        /// <summary>
        /// Adds each block's sizes to the ProgressState that doFciTest set as UserData and prints
        /// the running totals; the cast throws if UserData holds anything else.
        /// </summary>
        public static void cabComp_FileAdded(object sender, ProgressEventArgs e) {
            ProgressState state = (ProgressState)e.UserData;
            state.compressedTotal += e.CompressedBlockSize;
            state.uncompressedTotal += e.UncompressedBlockSize;
            Console.Write(StringTable.Get(2616), state.uncompressedTotal, state.compressedTotal);
            e.Result = 0;
        }

        public static void cabComp_FolderComplete(object sender, ProgressEventArgs e) {
            Console.Write(StringTable.Get(2694), Percent(e.FolderBytesCopied, e.FolderSize));
            e.Result = 0;
        }

        /// <summary>
        /// Integer percentage, truncated: 450000 of 900000 gives 50. A zero total returns 0 instead
        /// of dividing by zero. The product part * 100 is computed in int arithmetic.
        /// </summary>
        private static int Percent(int part, int total) {
            if (total == 0) {
                return 0;
            }
            return part * 100 / total;
        }

        /// <summary>
        /// Prints the compressor's estimated cabinet size next to the size actually written.
        /// </summary>
        public static void cabComp_CabinetComplete(object sender, ProgressEventArgs e) {
            Console.Write(StringTable.Get(2774), e.EstimatedCabSize, e.ActualCabSize);
            e.Result = 0;
        }

        /// <summary>
        /// Extracts every file in the cabinet through the notification handlers, which resolve
        /// names against destinationDirectory, so that field must already point at the target
        /// folder. The file is first opened only to confirm it is a cabinet, and that stream is
        /// closed before ExtractFiles opens the path itself. Either failure prints a message and
        /// returns false, and the decompressor is disposed on every return path.
        /// </summary>
        public bool doFdiTest(string cabinetFullPath) {
            if (!isLicensed) {
                return false;
            }
            using (CabDecompressor decompressor = new CabDecompressor()) {
                decompressor.NotifyCabinetInfo += new NotifyEventHandler(decomp_NotifyCabinetInfo);
                decompressor.NotifyCloseFile += new NotifyEventHandler(decomp_NotifyCloseFile);
                decompressor.NotifyCopyFile += new NotifyEventHandler(decomp_NotifyCopyFile);
                decompressor.NotifyEnumerate += new NotifyEventHandler(decomp_NotifyEnumerate);
                decompressor.NotifyNextCabinet += new NotifyEventHandler(decomp_NotifyNextCabinet);
                decompressor.NotifyPartialFile += new NotifyEventHandler(decomp_NotifyPartialFile);
                FdiCabinetInfo cabinetInfo = new FdiCabinetInfo();
                using (FileStream stream = new FileStream(cabinetFullPath, FileMode.Open, FileAccess.Read)) {
                    if (!decompressor.IsCabinetFile(stream, cabinetInfo)) {
                        Console.WriteLine(StringTable.Get(2874));
                        return false;
                    }
                }
                if (!decompressor.ExtractFiles(cabinetFullPath)) {
                    Console.WriteLine(StringTable.Get(2922), decompressor.ErrorInfo.FdiErrorCode);
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Result 0 accepts the cabinet header and lets extraction proceed.
        /// </summary>
        public static void decomp_NotifyCabinetInfo(object sender, NotifyEventArgs e) {
            e.Result = 0;
        }

        /// <summary>
        /// Reports a file whose start lies in an earlier cabinet, then continues with Result 0.
        /// </summary>
        public static void decomp_NotifyPartialFile(object sender, NotifyEventArgs e) {
            Console.WriteLine(StringTable.Get(2988), e.args.str1, e.args.str2, e.args.CabinetPathName);
            e.Result = 0;
        }

        /// <summary>
        /// Returning the opened handle as Result makes the decompressor write the entry into it.
        /// Result 0 skips the entry, which happens when its resolved path would fall outside
        /// destinationDirectory. The error code filled in by CabIO.FileOpen is not inspected here.
        /// </summary>
        public static void decomp_NotifyCopyFile(object sender, NotifyEventArgs e) {
            int error = 0;
            string destinationFile = destinationDirectory + e.args.str1;
            if (!IsInsideDestination(destinationFile)) {
                e.Result = 0;
                return;
            }
            // An entry stored with its folder needs that folder under the target.
            Directory.CreateDirectory(Path.GetDirectoryName(destinationFile));
            // FileMode.Create overwrites an existing file with the same name.
            IntPtr handle = CabIO.FileOpen(destinationFile, FileAccess.Write, FileShare.ReadWrite, FileMode.Create, ref error);
            e.Result = (int)handle;
        }

        /// <summary>
        /// Resolves both paths to absolute form and requires the file path to start with the base
        /// folder plus a trailing separator. The separator stops a file in a sibling folder such as
        /// out2 from matching base out. An empty destinationDirectory means the current folder. The
        /// comparison ignores case, and any exception from an invalid path counts as outside.
        /// </summary>
        private static bool IsInsideDestination(string destinationFile) {
            try {
                string baseDir = Path.GetFullPath(string.IsNullOrEmpty(destinationDirectory) ? "." : destinationDirectory);
                if (!baseDir.EndsWith(Path.DirectorySeparatorChar.ToString())) {
                    baseDir += Path.DirectorySeparatorChar;
                }
                string fullPath = Path.GetFullPath(destinationFile);
                return fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase);
            } catch (Exception) {
                return false;
            }
        }

        /// <summary>
        /// Closes the handle opened in decomp_NotifyCopyFile, then copies the DOS date and time
        /// stored in the cabinet onto both the creation and last-write times and applies the stored
        /// attributes. Result 1 tells the decompressor the file was closed successfully.
        /// </summary>
        public static void decomp_NotifyCloseFile(object sender, NotifyEventArgs e) {
            string destinationFile = destinationDirectory + e.args.str1;
            int error = 0;
            CabIO.FileClose(e.args.FileHandle, ref error, null);
            DateTime fileTime = FCntl.DateTimeFromDosDateTime(e.args.FileDate, e.args.FileTime);
            File.SetCreationTime(destinationFile, fileTime);
            File.SetLastWriteTime(destinationFile, fileTime);
            FileAttributes attributes = FCntl.FileAttributesFromFAttrs(e.args.FileAttributes);
            File.SetAttributes(destinationFile, attributes);
            e.Result = 1;
        }

        /// <summary>
        /// Result 0 lets the decompressor move on to the next cabinet of a set without changing its
        /// path.
        /// </summary>
        public static void decomp_NotifyNextCabinet(object sender, NotifyEventArgs e) {
            e.Result = 0;
        }

        /// <summary>
        /// Leaves Result untouched.
        /// </summary>
        public static void decomp_NotifyEnumerate(object sender, NotifyEventArgs e) {
        }

        /// <summary>
        /// Running byte totals for one compression run, shared with cabComp_FileAdded through
        /// UserData.
        /// </summary>
        internal class ProgressState {
            internal int compressedTotal;
            internal int uncompressedTotal;
        }
    }
}
