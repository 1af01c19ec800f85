/*
 * Tests GdoaSetting's site list, its JSON-like settings file, and the static mapping between site
 * URLs and names. The file tests go from a missing file, to a save and reload, to an unreadable
 * file. The other tests cover lookup by site type, replacing a saved site, and mapping a local
 * home page.
 */
using System.IO;
using CefSharp.WinForms.Example.Gdoa;
using Xunit;

namespace lanleRia.Tests
{
    public class GdoaSettingTests
    {
        [Fact]
        public void LoadsSavesAndFillsDefaultSites()
        {
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            string file = Path.Combine(dir, "GdoaSetting.txt");

            // A missing file still yields a usable object: checkflash is 1 and there are no sites.
            GdoaSetting none = new GdoaSetting().initGdoaSettingFile(dir, file);
            Assert.Equal(1, none.checkflash);
            Assert.Empty(none.sitelst);

            GdoaSetting s = new GdoaSetting { unitname = "unit1" };
            s.saveSiteMsg(new SiteMsg(2, "zs", "http://127.0.0.1:8080/", ""));
            s.toGdoaSettingFile(file);
            // Only a type 2 site was saved, but the reload also gets a home URL, so loading fills
            // in missing default sites.
            GdoaSetting back = new GdoaSetting().initGdoaSettingFile(dir, file);
            Assert.Equal("unit1", back.unitname);
            Assert.Equal("http://127.0.0.1:8080/", back.getSiteZsrz().siteurl);
            Assert.Equal("http://5Y.Study.home", back.getSiteHome().siteurl);

            // Unparseable content is not an error: both the type 2 and home sites fall back to
            // their default URLs.
            File.WriteAllText(file, "not json");
            GdoaSetting bad = new GdoaSetting().initGdoaSettingFile(dir, file);
            Assert.Equal("http://5Y.Study", bad.getSiteZsrz().siteurl);
            Assert.Equal("http://5Y.Study.home", bad.getSiteHome().siteurl);
        }

        [Fact]
        public void FindsAndSavesSitesByType()
        {
            GdoaSetting s = new GdoaSetting();
            Assert.Equal(-1, s.findSiteMsg(1));
            s.saveSiteMsg(new SiteMsg(1, "home", "http://a/", "x"));
            s.saveSiteMsg(new SiteMsg(3, "o1", "http://o1/", ""));
            // Saving type 1 a second time replaces the entry at index 0, so there are two sites in
            // total, not three.
            s.saveSiteMsg(new SiteMsg(1, "home2", "http://b/", "y"));
            Assert.Equal(2, s.sitelst.Count);
            Assert.Equal(0, s.findSiteMsg(1));
            SiteMsg home = s.getSiteHome();
            Assert.Equal("home2", home.sitename);
            Assert.Equal("http://b/", home.siteurl);
            // getSiteHome hands out a copy, so changing it leaves the stored site as it was.
            home.siteurl = "changed";
            Assert.Equal("http://b/", s.getSiteHome().siteurl);
            Assert.Equal("http://o1/", Assert.Single(s.getSiteOther()).siteurl);
            // With no type 2 site saved, the result is a SiteMsg with an empty URL rather than
            // null.
            Assert.Equal("", s.getSiteZsrz().siteurl);
        }

        [Fact]
        public void MapsSiteUrlsAndNames()
        {
            // A URL ending in FAVICON.ico, here in upper case, maps to the home name; other URLs
            // are returned unchanged.
            Assert.Equal("http://5Y.Study.home", GdoaSetting.getSiteSetName("http://x/a/FAVICON.ico"));
            Assert.Equal("http://x/a.html", GdoaSetting.getSiteSetName("http://x/a.html"));

            string app = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            // The home name maps to "" while lanleRia/file/home/index.html does not exist under
            // the app folder.
            Assert.Equal("", GdoaSetting.getSiteSetUrl(app, "http://5Y.Study.home"));
            Directory.CreateDirectory(Path.Combine(app, "lanleRia/file/home"));
            File.WriteAllText(Path.Combine(app, "lanleRia/file/home/index.html"), "<html></html>");
            // The file is created under file/home, but the returned path uses file_home.
            Assert.Equal(Path.Combine(app, "lanleRia/file_home/index.html"), GdoaSetting.getSiteSetUrl(app, "http://5Y.Study.home"));
            Assert.Equal("http://other/", GdoaSetting.getSiteSetUrl(app, "http://other/"));
        }
    }
}
