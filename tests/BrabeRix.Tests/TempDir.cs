using System;
using System.IO;

namespace BrabeRix.Tests
{
    // A fresh folder under the system temp folder, removed after the test.
    public class TempDir : IDisposable
    {
        public readonly string Path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "brx_" + Guid.NewGuid().ToString("N"));
        public TempDir() { Directory.CreateDirectory(Path); }
        public string F(params string[] parts) { return System.IO.Path.Combine(Path, System.IO.Path.Combine(parts)); }
        public void Dispose() { try { Directory.Delete(Path, true); } catch { } }
    }
}
