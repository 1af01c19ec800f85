/*
 * Exercises IO and Loger on real files in a TempDir. It covers in-place and file-to-file
 * encryption with the built-in, keyed and 8-character-key schemes, and text reading and writing in
 * the default code page, UTF-8 and a given encoding. It also covers folder creation, copying,
 * renaming and deletion, and the numbered-file helpers. Text and Plain are shared read-only
 * samples, and each Fact creates and disposes its own folder.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using BrabeRix.Log;
using Xunit;

namespace BrabeRix.Tests
{
    public class IOTests
    {
        /// <summary>
        /// The sample mixes Chinese, ASCII and a newline, so encryption and encodings are checked
        /// on multi-byte text.
        /// </summary>
        static readonly string Text = "考试内容 exam data\n第二行";
        static readonly byte[] Plain = Encoding.UTF8.GetBytes(Text);

        [Fact]
        public void Files_encrypt_and_decrypt_in_place_to_string_and_to_stream()
        {
            using (var d = new TempDir())
            {
                string f = d.F("a.txt");
                File.WriteAllBytes(f, Plain);
                Assert.True(IO.EncryptFile(f));
                // The encrypted bytes must differ from the plain ones. The two decrypt-to-memory
                // calls must read the plain text while leaving the file encrypted, and the later
                // DecryptFile then restores it byte for byte.
                Assert.NotEqual(Plain, File.ReadAllBytes(f));
                Assert.Equal(Text, IO.DecryptFile2Str(f));
                using (var ms = IO.DecryptFile2Stream(f))
                    Assert.Equal(Text, new StreamReader(ms, Encoding.UTF8).ReadToEnd());
                Assert.True(IO.DecryptFile(f));
                Assert.Equal(Plain, File.ReadAllBytes(f));
                // No temp file named by get_file_tmpname is left after the in-place round trip.
                Assert.False(File.Exists(IO.get_file_tmpname(f)));
                Assert.True(IO.EncryptFile_Key(f, "my key"));
                Assert.True(IO.DecryptFile_Key(f, "my key"));
                Assert.Equal(Plain, File.ReadAllBytes(f));
                // The _lin variants take an 8-character key; the 12-character "too long key" is
                // refused further down.
                Assert.True(IO.EncryptFile_Key_lin(f, "12345678"));
                Assert.True(IO.DecryptFile_Key_lin(f, "12345678"));
                Assert.Equal(Plain, File.ReadAllBytes(f));
            }
        }

        [Fact]
        public void Files_encrypt_to_another_file_over_an_older_longer_one()
        {
            using (var d = new TempDir())
            {
                string f = d.F("a.txt"), enc = d.F("a.enc"), dec = d.F("a.dec");
                File.WriteAllBytes(f, Plain);
                // Both destinations start at 500 bytes, longer than the result, so matching output
                // proves they are truncated and not partly overwritten. The source stays plain.
                File.WriteAllText(enc, new string('x', 500));
                File.WriteAllText(dec, new string('x', 500));
                Assert.True(IO.EncryptFile(f, enc));
                Assert.True(IO.DecryptFile(enc, dec));
                Assert.Equal(Plain, File.ReadAllBytes(dec));
                Assert.Equal(Plain, File.ReadAllBytes(f));
            }
        }

        [Fact]
        public void Decrypting_a_plain_file_or_with_a_wrong_key_fails_and_keeps_the_file()
        {
            using (var d = new TempDir())
            {
                string f = d.F("p.txt");
                File.WriteAllBytes(f, Plain);
                // A file that was never encrypted fails every decrypt call, with false, "" or
                // null, and its bytes are left as they were.
                Assert.False(IO.DecryptFile(f));
                Assert.False(IO.DecryptFile(f, d.F("out.txt")));
                Assert.Equal("", IO.DecryptFile2Str(f));
                Assert.Null(IO.DecryptFile2Stream(f));
                Assert.False(IO.EncryptFile_Key_lin(f, "too long key"));
                Assert.Equal(Plain, File.ReadAllBytes(f));
                Assert.True(IO.EncryptFile_Key(f, "right"));
                byte[] enc = File.ReadAllBytes(f);
                // A wrong key throws instead of returning false, and the encrypted bytes stay
                // untouched.
                Assert.ThrowsAny<Exception>(() => IO.DecryptFile_Key(f, "wrong"));
                Assert.Equal(enc, File.ReadAllBytes(f));
            }
        }

        [Fact]
        public void Text_is_written_and_read_in_each_encoding_and_log_lines_appended()
        {
            using (var d = new TempDir())
            {
                IO.write_file(d.F("g.txt"), "中文");
                // Without an encoding argument, write_file writes two bytes per Chinese character
                // and no preamble, and read_file reads them back.
                Assert.Equal(new byte[] { 0xD6, 0xD0, 0xCE, 0xC4 }, File.ReadAllBytes(d.F("g.txt")));
                Assert.Equal("中文", IO.read_file(d.F("g.txt")));
                IO.write_file_utf8(d.F("u.txt"), "中文");
                Assert.Equal("中文", IO.read_file_utf8(d.F("u.txt")));
                IO.write_file(d.F("w.txt"), "中文", Encoding.Unicode);
                Assert.Equal("中文", IO.readfile(d.F("w.txt"), Encoding.Unicode));
                // Writing shorter text replaces the file rather than leaving old bytes behind.
                IO.write_file(d.F("w.txt"), "x", Encoding.Unicode);
                Assert.Equal("x", IO.readfile(d.F("w.txt"), Encoding.Unicode));
                // Missing files read as "", except with read_file_utf8, which gives "{}".
                Assert.Equal("", IO.read_file(d.F("none.txt")));
                Assert.Equal("{}", IO.read_file_utf8(d.F("none.txt")));
                Assert.Equal("", IO.readfile(d.F("none.txt"), Encoding.UTF8));
                IO.write_fileappen(d.F("ap.txt"), "一");
                IO.write_fileappen(d.F("ap.txt"), "二");
                // Each append lands on its own line in GB2312.
                Assert.Equal(new[] { "一", "二" }, File.ReadAllLines(d.F("ap.txt"), Encoding.GetEncoding("GB2312")));
                Loger.logAppend(d.F("log.txt"), "登录 ok");
                // A log line is the time as yyyy/MM/dd HH:mm:ss, a comma, the message and a line
                // break.
                Assert.Matches(@"^\d{4}/\d{2}/\d{2} \d{2}:\d{2}:\d{2},登录 ok\r?\n$", IO.read_file(d.F("log.txt")));
            }
        }

        [Fact]
        public void Folders_are_created_copied_renamed_and_deleted()
        {
            using (var d = new TempDir())
            {
                Assert.True(IO.create_dir(d.F("src", "sub")));
                string p = d.F("src");
                // The ref form creates a named subfolder under an existing folder and updates the
                // path to it; a missing parent gives false.
                Assert.True(IO.create_dir(ref p, "more"));
                Assert.Equal(d.F("src", "more"), p);
                string missing = d.F("nope");
                Assert.False(IO.create_dir(ref missing, "x"));
                File.WriteAllText(d.F("src", "sub", "f.txt"), "old content");
                // create_file on an existing file empties it.
                IO.create_file(d.F("src", "sub", "f.txt"));
                Assert.Equal(0, new FileInfo(d.F("src", "sub", "f.txt")).Length);
                // copy_dir creates the target when it is missing and copies nested folders along
                // with files.
                IO.copy_dir(d.F("src", "sub"), d.F("new"));
                Assert.True(File.Exists(d.F("new", "f.txt")));
                File.WriteAllText(d.F("src", "a.txt"), "A");
                IO.create_dir(d.F("dst"));
                IO.copy_dir(d.F("src"), d.F("dst"));
                Assert.True(File.Exists(d.F("dst", "sub", "f.txt")));
                Assert.Equal("A", File.ReadAllText(d.F("dst", "a.txt")));
                // Copying from a missing folder or file throws.
                Assert.ThrowsAny<Exception>(() => IO.copy_dir(d.F("nope"), d.F("dst")));
                Assert.ThrowsAny<Exception>(() => IO.copy_file(d.F("nope.txt"), d.F("x.txt"), true));
                File.WriteAllText(d.F("dst", "b.txt"), "B");
                // rename_file replaces an existing target.
                IO.rename_file(d.F("dst", "a.txt"), d.F("dst", "b.txt"));
                Assert.Equal("A", File.ReadAllText(d.F("dst", "b.txt")));
                Assert.False(File.Exists(d.F("dst", "a.txt")));
                IO.rename_dir(d.F("dst", "sub"), d.F("dst", "sub2"));
                Assert.True(File.Exists(d.F("dst", "sub2", "f.txt")));
                File.WriteAllText(d.F("dst", "k1.txt"), ""); File.WriteAllText(d.F("dst", "k2.log"), "");
                // Given a folder and a prefix, delete_file removes every file whose name starts
                // with the prefix, whatever the extension.
                IO.delete_file(d.F("dst"), "k");
                Assert.Equal(new[] { "b.txt" }, Directory.GetFiles(d.F("dst")).Select(Path.GetFileName));
                Assert.True(IO.delete_file(d.F("dst", "b.txt")));
                // Deleting a file that is already gone still returns true.
                Assert.True(IO.delete_file(d.F("dst", "b.txt")));
                // delete_all_file removes only top-level files, and delete_dir leaves a folder
                // that still holds a subfolder. delete_all and delete_all_file_all remove the
                // whole tree.
                IO.delete_all_file(d.F("src"));
                Assert.Empty(Directory.GetFiles(d.F("src")));
                Assert.True(File.Exists(d.F("src", "sub", "f.txt")));
                IO.delete_dir(d.F("src"));
                Assert.True(Directory.Exists(d.F("src")));
                IO.delete_all(d.F("src"));
                Assert.False(Directory.Exists(d.F("src")));
                IO.delete_all_file_all(d.F("dst"));
                Assert.False(Directory.Exists(d.F("dst")));
            }
        }

        [Fact]
        public void Numbered_file_names_are_found_and_cleared()
        {
            using (var d = new TempDir())
            {
                // max_filename creates a missing folder and returns the prefix with the highest
                // matching number plus one, or 1 when none exist. r9.log and x.txt are ignored, so
                // r7 gives r8, and Rec5 later gives Rec6.
                Assert.Equal("r1.txt", IO.max_filename(d.F("new"), "r", ".txt"));
                Assert.True(Directory.Exists(d.F("new")));
                foreach (var n in new[] { "r1.txt", "r7.txt", "r9.log", "x.txt" })
                    File.WriteAllText(d.F("new", n), "");
                Assert.Equal("r8.txt", IO.max_filename(d.F("new"), "r", ".txt"));
                foreach (var n in new[] { "Rec2.txt", "Rec5.txt" })
                    File.WriteAllText(d.F("new", n), "");
                Assert.Equal("Rec6.txt", IO.max_filename(d.F("new"), "Rec", ".txt"));
                foreach (var n in new[] { "up_3.jpg", "up_12.jpg", "other.jpg", "up_20.png" })
                    File.WriteAllText(d.F(n), "");
                // DeleteOldFile deletes numbered files with the prefix and extension and returns
                // the highest number it saw, 12. up_20.png survives because of its extension.
                Assert.Equal(12, IO.DeleteOldFile(d.Path, "up", ".jpg"));
                Assert.Equal(new[] { "other.jpg", "up_20.png" }, Directory.GetFiles(d.Path).Select(Path.GetFileName).OrderBy(s => s));
                File.WriteAllText(d.F("a_up_5.png"), "");
                // With an empty extension and last argument 1, any extension matches, and so does
                // a name holding the prefix after other text. So up_20.png and a_up_5.png go, and
                // 20 is returned.
                Assert.Equal(20, IO.DeleteOldFile(d.Path, "up", "", 1));
                Assert.Equal(new[] { "other.jpg" }, Directory.GetFiles(d.Path).Select(Path.GetFileName));
                foreach (var n in new[] { "img_ss_0.jpg", "img_ss_4.jpg", "img_tt_1.jpg", "img_2.png", "img_5.png" })
                    File.WriteAllText(d.F(n), "");
                // Deleting around img_ss_4.jpg removes img_ss_0.jpg from the same name family and
                // keeps img_tt_1.jpg.
                IO.delete_imagefile(d.F("img_ss_4.jpg"), 3);
                Assert.False(File.Exists(d.F("img_ss_0.jpg")));
                Assert.True(File.Exists(d.F("img_tt_1.jpg")));
                // The result is 5 although only two files match: it is the highest number among
                // them, as with DeleteOldFile. A missing folder gives 0.
                Assert.Equal(5, IO.DeleteFiles(d.Path, "img_*.png"));
                Assert.False(File.Exists(d.F("img_2.png")));
                Assert.Equal(0, IO.DeleteFiles(d.F("nope"), "*"));
                // RandomNum returns the requested count of digits, with no digit equal to the one
                // before it.
                string num = IO.RandomNum(300);
                Assert.Matches(@"^\d{300}$", num);
                for (int i = 1; i < num.Length; i++) Assert.NotEqual(num[i - 1], num[i]);
            }
        }
    }
}
