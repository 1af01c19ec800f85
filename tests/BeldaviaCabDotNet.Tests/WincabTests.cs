/*
 * Checks that a wincab built from the code string shown turns down all four cabinet jobs
 * (cab_compressor, doFciTest, cab_decompressor and doFdiTest), each answering -1 or false, and
 * that no cabinet file appears. Work runs in a fresh temp folder that the finally block deletes
 * even when an assertion fails.
 */
using System.Collections.Generic;
using System.IO;
using Beldavia.CabDotNet;
using Xunit;

namespace BeldaviaCabDotNet.Tests {
    public class WincabTests {
        [Fact]
        public void UnlicensedWrapperRefusesEveryCabinetJob() {
            string dir = Path.Combine(Path.GetTempPath(), "beldavia_" + Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            try {
                string source = Path.Combine(dir, "a.txt");
                File.WriteAllText(source, "answer");
                string cab = Path.Combine(dir, "answers.cab");
                wincab wrapper = new wincab("YOUR_WINCAB_CODE");

                Assert.Equal(-1, wrapper.cab_compressor(dir, cab));
                Assert.False(wrapper.doFciTest(new List<cabfileclass> { new cabfileclass { filename = source } }, "answers.cab"));
                Assert.False(File.Exists(cab));

                // A file now sits at the cabinet path, so the extract calls have real input and
                // their -1 and false come from refusal, not from a missing cabinet.
                File.WriteAllText(cab, "not extracted");
                Assert.Equal(-1, wrapper.cab_decompressor(cab, dir));
                Assert.False(wrapper.doFdiTest(cab));
            } finally {
                Directory.Delete(dir, true);
            }
        }
    }
}
