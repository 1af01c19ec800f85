/*
 * Pins the behaviour of the Converter, Funs, PowerChecker and Des helpers with fixed inputs and
 * expected outputs. It covers fallbacks for unparsable text, list formatting for HTML, script and
 * SQL, and reversible string codecs. It also covers week and term arithmetic, role bit masks,
 * course and module id mappings, and random number ranges. Each Fact builds its own input and
 * shares no state with the others. The photo-name, id-stamp and random checks depend on the
 * current year, the clock or chance.
 */
using System;
using System.Globalization;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using BrabeRix.Common;
using BrabeRix.Const;
using BrabeRix.Encode;
using BrabeRix.Power;
using Xunit;

namespace BrabeRix.Tests
{
    public class ConverterTests
    {
        [Fact]
        public void Conversions_are_null_safe_with_their_defaults()
        {
            Assert.Equal("", Converter.to_str(null));
            // to_str drops only trailing whitespace: " a  " keeps its leading space and loses the
            // two after it.
            Assert.Equal(" a", Converter.to_str(" a  "));
            Assert.Equal(12, Converter.to_int("12"));
            // The suffix picks the fallback: to_int and to_int_1 answer -1 for text that will not
            // parse, and to_int_0 answers 0. 40000 lies above Int16.MaxValue (32767), so all three
            // parse into a full int.
            Assert.Equal(-1, Converter.to_int("x"));
            Assert.Equal(-1, Converter.to_int_1(null));
            Assert.Equal(0, Converter.to_int_0(""));
            Assert.Equal(40000, Converter.to_int("40000"));
            Assert.Equal(40000, Converter.to_int_0("40000"));
            Assert.Equal(40000, Converter.to_int_1("40000"));
            // 5000000000 exceeds Int32.MaxValue, so the long converters must not pass through int.
            // to_long falls back to -1 and to_long_0 to 0.
            Assert.Equal(5000000000L, Converter.to_long_0("5000000000"));
            Assert.Equal(-1L, Converter.to_long(""));
            Assert.Equal(0L, Converter.to_long_0("bad"));
            Assert.Equal(70000, Converter.to_int32_0("70000"));
            Assert.True(Converter.to_bool("True"));
            // Only text that parses as a boolean counts, so "yes" gives false.
            Assert.False(Converter.to_bool("yes"));
            Assert.Equal(new DateTime(2024, 3, 5, 10, 0, 0), Converter.to_dtime("2024-03-05 10:00:00"));
            // Each date converter has its own fallback: to_dtime gives 1 January 1970 for junk,
            // and to_dtime1800 gives 1 January 1800 for null.
            Assert.Equal(new DateTime(1970, 1, 1), Converter.to_dtime("junk"));
            Assert.Equal(new DateTime(1800, 1, 1), Converter.to_dtime1800(null));
            Assert.Equal(2.5f, Converter.to_float_0("2.5"));
            Assert.Equal(-1f, Converter.to_float(null));
            Assert.Equal(new Version(1, 2, 3), Converter.to_version("1.2.3"));
            // An unparsable version becomes new Version(), that is 0.0, not null.
            Assert.Equal(new Version(), Converter.to_version("x"));
        }

        [Fact]
        public void Lists_and_filtered_text_are_formatted()
        {
            var ls = new List<string> { "a", "b'c" };
            // Items are numbered from 1 with "、" after the number. The HTML form ends each with
            // <br/> and the script form with CRLF, and neither escapes the quote.
            Assert.Equal("1、a<br/>2、b'c<br/>", Converter.list2str_html(ls));
            Assert.Equal("1、a\r\n2、b'c\r\n", Converter.list2str_js(ls));
            // With two or more items the SQL form is an in (...) clause with each quote doubled,
            // so "b'c" becomes 'b''c'. One item gives just the quoted value, and no items give "".
            Assert.Equal("in ('a','b''c')", Converter.list2str_sql(ls, ","));
            Assert.Equal("'a'", Converter.list2str_sql(new List<string> { "a" }, ","));
            Assert.Equal("", Converter.list2str_sql(new List<string>(), ","));
            // qidlist2where gives the parenthesised list without the in keyword, and "" when the
            // list is empty.
            Assert.Equal("('a','b''c')", Converter.qidlist2where(ls));
            Assert.Equal("", Converter.qidlist2where(new List<string>()));
            // to_stritem strips tags and masks the separators a list item must not hold
            Assert.Equal("x*y*z", Converter.to_stritem("<b>x,y'z</b>  "));
            // to_strtxt drops scripts, script links and event handlers, keeps other markup
            Assert.Equal("hi <a href=\"go()\">a</a>",
                Converter.to_strtxt("hi<SCRIPT type=\"x\">alert(1)</script> <a href=\"javascript:go()\" onclick=\"x()\">a</a>"));
        }

        [Fact]
        public void Encode_decode_pairs_round_trip_with_the_code_keys()
        {
            // The sample mixes Chinese, a space and the query separators |, &, = and ?, so every
            // codec must carry all of them through unchanged.
            const string t = "考试 exam|1&2=?";
            var pairs = new List<Tuple<Func<object, string>, Func<object, string>>>
            {
                Tuple.Create<Func<object, string>, Func<object, string>>(Converter.to_str_encode_other, Converter.to_str_decode_other),
                Tuple.Create<Func<object, string>, Func<object, string>>(Converter.to_str_encode_st50, Converter.to_str_decode_st50),
                Tuple.Create<Func<object, string>, Func<object, string>>(Converter.to_str_encode_db, Converter.to_str_decode_db),
                Tuple.Create<Func<object, string>, Func<object, string>>(Converter.to_str_zfburl_pageencode, Converter.to_str_zfburl_pagedecode),
                Tuple.Create<Func<object, string>, Func<object, string>>(Converter.to_str_encode_frm, Converter.to_str_decode_frm),
                Tuple.Create<Func<object, string>, Func<object, string>>(Converter.to_str_encode_md5, Converter.to_str_decode_md5),
                Tuple.Create<Func<object, string>, Func<object, string>>(Converter.to_str_encode_page, Converter.to_str_decode_page),
                Tuple.Create<Func<object, string>, Func<object, string>>(Converter.to_str_encode_lin, Converter.to_str_decode_lin),
                Tuple.Create<Func<object, string>, Func<object, string>>(Converter.to_str_encode_linclienturl, Converter.to_str_decode_linclienturl),
                Tuple.Create<Func<object, string>, Func<object, string>>(Converter.to_str_encode_linclient, Converter.to_str_decode_linclient),
            };
            // Each encoder gets the sample plus two trailing spaces, and the decoder must return
            // the sample without them, so trailing whitespace is dropped on the way. The encoded
            // form must be non-empty and must not show "exam" in clear.
            foreach (var p in pairs)
            {
                string e = p.Item1(t + "  ");
                Assert.False(string.IsNullOrEmpty(e));
                Assert.DoesNotContain("exam", e);
                Assert.Equal(t, p.Item2(e));
            }
            // These four pairs are checked without the padding and without the "exam" check.
            Assert.Equal(t, Converter.to_str_decode_base64(Converter.to_str_encode_base64(t)));
            Assert.Equal(t, Converter.to_str_decodebase64(Converter.to_str_encodebase64(t)));
            Assert.Equal(t, Converter.to_str_decodebase64_db(Converter.to_str_encodebase64_db(t)));
            Assert.Equal(t, Converter.to_str_url_pagedecode(Converter.to_str_url_pageencode(t)));
            // to_str_encode_md5pw gives a fixed lowercase 32-hex-digit digest for "abc", and no
            // decoder is paired with it.
            Assert.Equal("900150983cd24fb0d6963f7d28e17f72", Converter.to_str_encode_md5pw("abc"));
            var list = new List<string> { "a", t };
            // Both list packers round-trip an item holding Chinese and the separators, keeping the
            // order.
            Assert.Equal(list, Converter.to_palist(Converter.to_linkpa(list)));
            Assert.Equal(list, Converter.to_datalist(Converter.to_datatxt(list)));
            // the Java DES variant takes a whole 8-byte key and gives hex
            string j = Des.EncodeDESJava("test1234", t);
            // The ciphertext is uppercase hex, two digits per byte.
            Assert.Matches("^([0-9A-F]{2})+$", j);
            Assert.Equal(t, Des.DecodeDESJava("test1234", j));
        }

        [Fact]
        public void Bad_input_to_decoders_gives_empty()
        {
            // Each decoder here answers "" on input it cannot read instead of throwing, and the
            // md5 encoders answer "" for null or empty input.
            Assert.Equal("", Converter.to_str_decode_page("not base64!"));
            Assert.Equal("", Converter.to_str_decode_db("###"));
            Assert.Equal("", Converter.to_str_decode_md5("zz"));
            Assert.Equal("", Converter.to_str_decode_base64("%%"));
            Assert.Equal("", Converter.to_str_encode_md5(null));
            Assert.Equal("", Converter.to_str_encode_md5pw(""));
            // Des.DecodeDES with the key shown cannot read a page-encoded value, and it too
            // returns "" instead of throwing.
            Assert.Equal("", Des.DecodeDES("otherkey", Converter.to_str_encode_page("abc")));
        }

        [Fact]
        public void Week_and_term_helpers()
        {
            // 6 March 2024 is a Wednesday and 10 March a Sunday, and each gets its Chinese weekday
            // name.
            Assert.Equal("星期三", Converter.getdayofweek(new DateTime(2024, 3, 6)));
            Assert.Equal("星期日", Converter.getdayofweek(new DateTime(2024, 3, 10)));
            // The term starts on Monday 2 September. Saturday the 7th is week 1, Monday the 9th is
            // week 2, and a date before the start gives 0.
            var start = new DateTime(2024, 9, 2);
            Assert.Equal(1, Converter.getschtermweek(start, new DateTime(2024, 9, 7)));
            Assert.Equal(2, Converter.getschtermweek(start, new DateTime(2024, 9, 9)));
            Assert.Equal(0, Converter.getschtermweek(start, new DateTime(2023, 9, 9)));
            // getweekofyear must match the invariant calendar, with weeks beginning on Sunday and
            // week 1 holding 1 January, for every day of four years including leap 2024.
            for (var d = new DateTime(2021, 1, 1); d.Year < 2025; d = d.AddDays(1))
                Assert.Equal(CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(d, CalendarWeekRule.FirstDay, DayOfWeek.Sunday), Converter.getweekofyear(d));
            // Term weeks begin on Sunday. A term starting Tuesday 1 September 2020 counts from
            // Sunday 30 August, and Sunday 10 January lies 133 days (19 weeks) later, opening week
            // 20. Likewise, 28 August 2022 to 1 January 2023 is 126 days, or 18 weeks, giving week
            // 19.
            Assert.Equal(20, Converter.getschtermweek(new DateTime(2020, 9, 1), new DateTime(2021, 1, 10)));
            Assert.Equal(19, Converter.getschtermweek(new DateTime(2022, 9, 1), new DateTime(2023, 1, 1)));
            var t = new DateTime(2024, 5, 6, 7, 8, 9, 123);
            // Round-tripping a time with 123 ms shows the integer form keeps milliseconds.
            Assert.Equal(t, Converter.ConvertStringToDateTime(Converter.ConvertDateTimeToInt(t).ToString()));
        }

        [Fact]
        public void Roles_map_between_ids_bits_and_enums()
        {
            // get_role maps a role id to its enum, and 0 gives Anonymous.
            Assert.Equal(Enum_UserRoles.Stud, PowerChecker.get_role(512));
            Assert.Equal(Enum_UserRoles.Teacher, PowerChecker.get_role(128));
            Assert.Equal(Enum_UserRoles.DsAdmin, PowerChecker.get_role(5));
            Assert.Equal(Enum_UserRoles.Anonymous, PowerChecker.get_role(0));
            // had_power treats the second argument as a mask and is true when it shares any bit. 6
            // (110) and 3 (011) share 2, while 6 and 1 share none.
            Assert.True(PowerChecker.had_power(6, 2));
            Assert.False(PowerChecker.had_power(6, 1));
            Assert.True(PowerChecker.had_power(6, 3));
            // 641 = 512 + 128 + 1, and role2list returns the set bits in ascending order; 0 gives
            // an empty list.
            Assert.Equal(new List<long> { 1, 128, 512 }, Converter.role2list(641));
            Assert.Empty(Converter.role2list(0));
            Assert.Equal(512, Converter.get_power(10));
            Assert.Equal(0, Converter.get_power(0));
            Assert.Equal("1,128", Converter.rolelist2str(new List<long> { 1, 128 }, ","));
            Assert.Equal(128, Converter.to_roleid(Enum_UserRoles.Teacher));
            Assert.Equal(Enum_UserRoles.RTeacher, Converter.to_roleenum(64));
            // to_roletype ranks 512, 128, 16 and 0 as 3, 2, 1 and 0.
            Assert.Equal(new[] { 3, 2, 1, 0 }, new long[] { 512, 128, 16, 0 }.Select(Converter.to_roletype));
        }

        [Fact]
        public void Course_and_module_mappings()
        {
            // ttypeid2type and ttype2typeid are inverses over these five ids. An unknown id gives
            // "" and an unknown name gives -1.
            foreach (int id in new[] { 2, 101, 102, 110, 111 })
                Assert.Equal(id, Converter.ttype2typeid(Converter.ttypeid2type(id)));
            Assert.Equal("", Converter.ttypeid2type(5));
            Assert.Equal(-1, Converter.ttype2typeid("x"));
            // lmid2tbname and tbname2lmid are inverses for module ids 3 to 6, and the upper-case
            // table name below still maps to 3.
            for (int lm = 3; lm <= 6; lm++)
                Assert.Equal(lm, Converter.tbname2lmid(Converter.lmid2tbname(lm)));
            Assert.Equal(3, Converter.tbname2lmid("T_KE_DOUWENDATA"));
            // The title depends on both the first argument and the module id, and an unknown
            // module id gives "".
            Assert.Equal("作业指导", Converter.lmid2title("10", 3));
            Assert.Equal("问题章节", Converter.lmid2title("20", 3));
            Assert.Equal("", Converter.lmid2title("20", 99));
            Assert.Equal(1, Converter.courseid2ctype("16"));
            Assert.Equal(0, Converter.courseid2ctype("11"));
            Assert.Equal(1, Converter.stype2style("docx"));
            Assert.Equal("t_zy_cczycomit", Converter.stype2tbname("pdf"));
            Assert.Equal("英语知识点", Converter.ctypeid2title(2));
            Assert.Equal("空间知识点", Converter.ctypeid2title(9));
            // The URL is relative and repeats the first argument in the folder and the page name,
            // followed by a dt= query value.
            Assert.StartsWith("../zxcoex/res/10/cc_Pager.aspx/10_WebCN.htm?dt=", Converter.make_lmurl("10", 4));
            // a module guid is cid(6) + lmid(4) + node id padded to 16; the node id comes back out
            string guid = Converter.make_lmguid("100010", 3, "0102");
            // Worked example: "100010", then lmid 3 padded to "0003", then "0102" left-padded with
            // zeros to 16 digits.
            Assert.Equal("1000100003" + "0000000000000102", guid);
            Assert.Equal("0102", Converter.lmguid2nodeid(guid));
            // The root id is the first two digits of the node id. A string too short to hold the
            // prefix gives "" for the node id.
            Assert.Equal("01", Converter.lmguid2rootid(guid));
            Assert.Equal("", Converter.lmguid2nodeid("short"));
            // A user id splits at '@' into the student id before it and the domain after it;
            // without '@' the domain is "".
            Assert.Equal("s01", Converter.userid2studid("s01@sch"));
            Assert.Equal("sch", Converter.userid2udomain("s01@sch"));
            Assert.Equal("", Converter.userid2udomain("s01"));
            // MakeComid puts 21 digits after the student id.
            Assert.Matches(@"^s01\d{21}$", Converter.MakeComid("s01@sch"));
            var dt = new DataTable();
            dt.Columns.Add("UnitDomain"); dt.Columns.Add("UnitId");
            dt.Rows.Add("sch", "u1"); dt.Rows.Add("oth", "u2"); dt.Rows.Add("sch", "u3");
            // Only rows whose UnitDomain equals the domain after '@' are returned, in table order,
            // and a user id without '@' matches none.
            Assert.Equal(new List<string> { "u1", "u3" }, Converter.get_unitidlist_by_uid(dt, "s01@sch"));
            Assert.Empty(Converter.get_unitidlist_by_uid(dt, "s01"));
            int y = DateTime.Now.Year;
            // The photo name takes the current year in place of the old one, then the user id, a
            // counter and the new file's extension. An old counter of 3 becomes 4, while 9 or an
            // unparsable name restarts at 1.
            Assert.Equal(y + "_u1_4.png", Funs.get_userphoto_file("u1", "2023_u1_3.jpg", "new.png"));
            Assert.Equal(y + "_u1_1.png", Funs.get_userphoto_file("u1", "2023_u1_9.jpg", "new.png"));
            Assert.Equal(y + "_u1_1.png", Funs.get_userphoto_file("u1", "bad", "new.png"));
        }

        [Fact]
        public void Funs_text_and_id_helpers()
        {
            // The CR and the LF each end a paragraph, so "a\r\nb" yields an empty <p></p> between
            // the two lines.
            Assert.Equal("<p>a</p><p></p><p>b</p>", Funs.sttxt_view("a\r\nb"));
            // sttxt_safeview HTML-encodes the text before wrapping it, so tags show as text.
            Assert.Equal("<p>&lt;b&gt;</p>", Funs.sttxt_safeview("<b>"));
            // sttxt_edit turns each paragraph back into a CR-terminated line.
            Assert.Equal("a\rb\r", Funs.sttxt_edit("a<p>b</p>"));
            // Image sources come back in document order, whatever the tag case, attribute order or
            // quote kind.
            Assert.Equal(new[] { "a.png", "b.jpg" }, Funs.GetHtmlImgUrlList("<img src='a.png'> x <IMG class=c SRC=\"b.jpg\"/>"));
            Assert.Matches(@"^t\d+\d{4}$", Funs.get_trade_no());
            Assert.Matches(@"^\d{14}$", Funs.get_filenamedtime());
            // get_datetime_param yields page-encoded text with URL encoding on top, and undoing
            // both gives 17 digits.
            string dtp = Converter.to_str_decode_page(Converter.to_str_url_pagedecode(Funs.get_datetime_param()));
            Assert.Matches(@"^\d{17}$", dtp);
            var dt = new DataTable();
            dt.Columns.Add("t", typeof(long));
            dt.Rows.Add(5L); dt.Rows.Add(9L); dt.Rows.Add(DBNull.Value);
            // The DBNull row is skipped, and the largest value, 9, comes back.
            Assert.Equal(9, Funs.get_max_dt(dt, "t"));
            int r = Funs.getRandomNum(1, 5);
            // The upper bound is exclusive, so getRandomNum(1, 5) stays within 1 to 4.
            Assert.InRange(r, 1, 4);
        }

        [Fact]
        public void Several_random_numbers_from_a_range_are_distinct()
        {
            for (int n = 0; n < 20; n++)
            {
                // Asking for as many numbers as the half-open range holds must return each value
                // once, so the sorted draw equals the whole range. Twenty repeats make a duplicate
                // likely to show up if one can occur.
                Assert.Equal(new[] { 1, 2, 3, 4, 5, 6, 7, 8, 9 }, Funs.getRandomNum(9, 1, 10).OrderBy(v => v));
                Assert.Equal(new[] { 0, 1, 2, 3, 4 }, Funs.getRandomNum(5, 0, 5).OrderBy(v => v));
            }
        }
    }
}
