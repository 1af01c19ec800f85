/*
 * Pins the date helpers in DateFuns, Compare and DTimeComparer, and the thumbnail modes of
 * ImageSave. Weeks run Monday to Sunday, week and month bounds keep the time of day, and the
 * overloads without a second date use the current date or year. The thumbnail Fact draws a striped
 * 80 by 40 PNG, shrinks it in four modes, and checks size, format and, for the crop, pixel
 * colours.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using BrabeRix.Common;
using Xunit;

namespace BrabeRix.Tests
{
    public class DateImageTests
    {
        [Fact]
        public void Date_modes_weeks_months_and_differences()
        {
            DateTime a = new DateTime(2024, 1, 20), wed = new DateTime(2024, 3, 6, 15, 0, 0), sun = new DateTime(2024, 3, 10);
            // DateStaticsFs gives 1 for the same day, 2 for spans of 15 and 21 days, 3 for a
            // 41-day span, and 0 when the end comes before the start.
            Assert.Equal(1, DateFuns.DateStaticsFs(a, a));
            Assert.Equal(2, DateFuns.DateStaticsFs(new DateTime(2024, 1, 5), a));
            Assert.Equal(2, DateFuns.DateStaticsFs(a, new DateTime(2024, 2, 10)));
            Assert.Equal(3, DateFuns.DateStaticsFs(a, new DateTime(2024, 3, 1)));
            Assert.Equal(0, DateFuns.DateStaticsFs(a, new DateTime(2024, 1, 1)));
            // The time of day is kept: Wednesday 6 March at 15:00 gives Monday 4 March at 15:00
            // and Sunday 10 March at 15:00. A Sunday counts as the last day of its own week.
            Assert.Equal(new DateTime(2024, 3, 4, 15, 0, 0), DateFuns.CalculateFirstDateOfWeek(wed));
            Assert.Equal(new DateTime(2024, 3, 4), DateFuns.CalculateFirstDateOfWeek(sun));
            Assert.Equal(new DateTime(2024, 3, 10, 15, 0, 0), DateFuns.CalculateLastDateOfWeek(wed));
            Assert.Equal(sun, DateFuns.CalculateLastDateOfWeek(sun));
            // Sunday 10 March and Monday 4 March share a week, while Monday the 11th starts a new
            // one. Thursday 29 February and Friday 1 March are reported as different weeks.
            Assert.True(DateFuns.IsThisWeek(sun, new DateTime(2024, 3, 4)));
            Assert.False(DateFuns.IsThisWeek(new DateTime(2024, 3, 11), sun));
            Assert.False(DateFuns.IsThisWeek(new DateTime(2024, 3, 1), new DateTime(2024, 2, 29)));
            Assert.True(DateFuns.IsThisWeek(DateTime.Now));
            Assert.False(DateFuns.IsThisWeek(DateTime.Now.AddDays(-7)));
            Assert.True(DateFuns.IsThisMonth(wed, sun));
            Assert.False(DateFuns.IsThisMonth(wed, new DateTime(2023, 3, 6)));
            // Month bounds keep the time too. February 2024 ends on the 29th, and the int
            // overloads use the current year.
            Assert.Equal(new DateTime(2024, 3, 1, 15, 0, 0), DateFuns.CalculateFirstDateOfMonth(wed));
            Assert.Equal(new DateTime(2024, 2, 29), DateFuns.CalculateLastDateOfMonth(new DateTime(2024, 2, 10)));
            Assert.Equal(new DateTime(2024, 1, 31), DateFuns.CalculateLastDateOfMonth(new DateTime(2024, 1, 31)));
            Assert.Equal(new DateTime(DateTime.Now.Year, 2, 1), DateFuns.CalculateFirstDateOfMonth(2));
            Assert.Equal(new DateTime(DateTime.Now.Year, 12, 31), DateFuns.CalculateLastDateOfMonth(12));
            DateTime s = new DateTime(2024, 3, 1, 10, 0, 0), e = new DateTime(2024, 3, 3, 12, 30, 15);
            // e - s is 2 days, 2 hours, 30 minutes and 15 seconds. The Day, Hours, Minutes and
            // Second calls return these parts, not totals, and Hours still gives 2 with its
            // arguments swapped.
            Assert.Equal(e - s, Compare.DtimeCompare(s, e));
            Assert.Equal(2, Compare.DtimeCompare_Day(s, e));
            Assert.Equal(2, Compare.DtimeCompare_Hours(e, s));
            Assert.Equal(30, Compare.DtimeCompare_Minutes(s, e));
            Assert.Equal(15, Compare.DtimeCompare_Second(s, e));
            // The signed forms count whole days as first minus second: -2 for (s, e) and 2 for (e,
            // s).
            Assert.Equal(-2, Compare.DatetimeCompare(s, e));
            Assert.Equal(2, Compare.DtimeCompare1(e, s));
            Assert.Equal(-2, DTimeComparer.DtimeCompare(s, e));
        }

        [Fact]
        public void Thumbnails_are_made_in_each_mode()
        {
            using (var d = new TempDir())
            {
                string src = d.F("src.png");
                using (var b = new Bitmap(80, 40))
                using (var g = Graphics.FromImage(b))
                {
                    // The stripes are red for x 0 to 20, blue for 20 to 60 and lime for 60 to 80.
                    g.FillRectangle(Brushes.Red, 0, 0, 20, 40);
                    g.FillRectangle(Brushes.Blue, 20, 0, 40, 40);
                    g.FillRectangle(Brushes.Lime, 60, 0, 20, 40);
                    b.Save(src, ImageFormat.Png);
                }
                // Each case is the mode, the requested width and height, then the expected width
                // and height. "W" fixes width 40, so height is 40·40/80 = 20. "h" fixes height 10,
                // so width is 80·10/40 = 20. "CUT" takes the centred 40 by 40 square (x 20 to 60,
                // all blue) down to 20 by 20, and any other mode stretches to exactly 30 by 30.
                var cases = new[] { Tuple.Create("W", 40, 0, 40, 20), Tuple.Create("h", 0, 10, 20, 10), Tuple.Create("CUT", 20, 20, 20, 20), Tuple.Create("x", 30, 30, 30, 30) };
                foreach (var c in cases)
                {
                    string t = d.F(c.Item1 + ".jpg");
                    ImageSave.MakeThumbnail(src, t, c.Item2, c.Item3, c.Item1);
                    using (var img = new Bitmap(t))
                    {
                        // The output is JPEG even though the source is PNG.
                        Assert.Equal(ImageFormat.Jpeg.Guid, img.RawFormat.Guid);
                        Assert.Equal(new Size(c.Item4, c.Item5), img.Size);
                        if (c.Item1 == "CUT")
                        {
                            // the crop is the blue middle of the picture
                            foreach (int px in new[] { 1, 18 })
                            {
                                Color p = img.GetPixel(px, 10);
                                Assert.True(p.B > 180 && p.R < 80 && p.G < 80, p.ToString());
                            }
                        }
                    }
                }
                // A missing source, or a target folder that does not exist, makes MakeThumbnail
                // throw.
                Assert.ThrowsAny<Exception>(() => ImageSave.MakeThumbnail(d.F("none.png"), d.F("n.jpg"), 10, 10, "W"));
                Assert.ThrowsAny<Exception>(() => ImageSave.MakeThumbnail(src, d.F("no", "n.jpg"), 10, 10, "W"));
            }
        }
    }
}
