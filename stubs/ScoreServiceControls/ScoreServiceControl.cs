// Stands in for ScoreServiceControls, the Office grading engine that alsanix.get201Xresult calls
// (testxml.ScoreServiceControls.ScoreServiceControl.Get{Word,Excel,PPT}Result[2016], GetAccessResult).
// It does no per-point Office grading: it compares the candidate's files with the reference files.
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Xml;

namespace testxml.ScoreServiceControls
{
    /// <summary>
    /// Scores one Office question. answerDir holds the question's reference files (the exam's
    /// "项目档案\qid" folder) and workDir the candidate's files as the caller copied them: for Word,
    /// Excel and PowerPoint the files named qid* directly in workDir, for Access every database
    /// in workDir. Each reference file of the application's kind counts an equal share of fullScore,
    /// earned when a candidate file of the same kind holds the same content: the same text for
    /// Office Open XML files (docx, xlsx, pptx), the same bytes for the older binary formats. With
    /// no reference file the score is 0. The two trailing arguments are taken and not used.
    /// </summary>
    public static class ScoreServiceControl
    {
        private static readonly string[] Word = { ".doc", ".docx" };
        private static readonly string[] Excel = { ".xls", ".xlsx" };
        private static readonly string[] PPT = { ".ppt", ".pptx" };
        private static readonly string[] Access = { ".mdb", ".accdb" };

        public static float GetWordResult(string answerDir, string answerName, string qid, string workDir, float fullScore, object options, bool debug)
        {
            return Score(answerDir, qid, workDir, fullScore, Word, true);
        }

        public static float GetWordResult2016(string answerDir, string answerName, string qid, string workDir, float fullScore, object options, bool debug)
        {
            return Score(answerDir, qid, workDir, fullScore, Word, true);
        }

        public static float GetExcelResult(string answerDir, string answerName, string qid, string workDir, float fullScore, object options, bool debug)
        {
            return Score(answerDir, qid, workDir, fullScore, Excel, true);
        }

        public static float GetExcelResult2016(string answerDir, string answerName, string qid, string workDir, float fullScore, object options, bool debug)
        {
            return Score(answerDir, qid, workDir, fullScore, Excel, true);
        }

        public static float GetPPTResult(string answerDir, string answerName, string qid, string workDir, float fullScore, object options, bool debug)
        {
            return Score(answerDir, qid, workDir, fullScore, PPT, true);
        }

        public static float GetPPTResult2016(string answerDir, string answerName, string qid, string workDir, float fullScore, object options, bool debug)
        {
            return Score(answerDir, qid, workDir, fullScore, PPT, true);
        }

        public static float GetAccessResult(string answerDir, string answerName, string qid, string workDir, float fullScore, object options, bool debug)
        {
            return Score(answerDir, qid, workDir, fullScore, Access, false);
        }

        private static float Score(string answerDir, string qid, string workDir, float fullScore, string[] kinds, bool byQid)
        {
            string[] answers = Files(answerDir, "*", kinds);
            if (answers.Length == 0) return 0;
            string[] candidates = Files(workDir, byQid ? qid + "*" : "*", kinds);
            string[] done = candidates.Select(Content).ToArray();
            int matched = answers.Count(a => done.Contains(Content(a)));
            return fullScore * matched / answers.Length;
        }

        private static string[] Files(string dir, string pattern, string[] kinds)
        {
            if (!Directory.Exists(dir)) return new string[0];
            return Directory.GetFiles(dir, pattern)
                .Where(f => kinds.Contains(Path.GetExtension(f).ToLowerInvariant()))
                .ToArray();
        }

        /// <summary>
        /// The text of every XML part of an Office Open XML package except its properties, in
        /// part order; for any other file its bytes in base64.
        /// </summary>
        private static string Content(string file)
        {
            byte[] bytes = File.ReadAllBytes(file);
            if (!Path.GetExtension(file).EndsWith("x", StringComparison.OrdinalIgnoreCase))
                return Convert.ToBase64String(bytes);
            var text = new StringBuilder();
            using (var zip = new ZipArchive(new MemoryStream(bytes), ZipArchiveMode.Read))
            {
                foreach (ZipArchiveEntry part in zip.Entries.OrderBy(e => e.FullName, StringComparer.Ordinal))
                {
                    if (!part.FullName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) || part.FullName.StartsWith("docProps/")) continue;
                    var doc = new XmlDocument();
                    using (Stream s = part.Open()) doc.Load(s);
                    text.Append(part.FullName).Append('\n').Append(doc.DocumentElement.InnerText).Append('\n');
                }
            }
            return text.ToString();
        }
    }
}
