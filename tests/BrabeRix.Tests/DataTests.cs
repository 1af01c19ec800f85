/*
 * Checks the data helpers end to end. It covers object serialization as plain JSON, an encoded
 * form, Base64 and binary, and turning a DataTable into JSON-ready columns. It also covers
 * building, saving and reloading an Xml document in two encodings, and packing URL and upload
 * parameters into query strings and back. Each Fact builds its own inputs, and the file-based one
 * works inside a TempDir disposed at the end.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Text;
using System.Web;
using BrabeRix.Common;
using BrabeRix.Json;
using BrabeRix.UpFile;
using Xunit;

namespace BrabeRix.Tests
{
    public class DataTests
    {
        [Fact]
        public void Objects_serialize_as_json_plain_encoded_base64_and_binary()
        {
            var r = new C_JsonInfo_Result(3, "消息", "e");
            string s = ClassSerializers.Object2String(r);
            Assert.Contains("\"msg\":\"消息\"", s);
            Assert.Equal("消息", ClassSerializers.String2Objcec<C_JsonInfo_Result>(s).msg);
            // With the flag set, the output is encoded so no key name shows, and String2Objcec
            // needs the same flag to read it back.
            string enc = ClassSerializers.Object2String(r, true);
            Assert.DoesNotContain("msg", enc);
            var back = ClassSerializers.String2Objcec<C_JsonInfo_Result>(enc, true);
            Assert.Equal(3, back.RetState);
            Assert.True(back.b_err);
            string b64 = ClassSerializers.Object2StringBase64(r, true);
            Assert.Equal("消息", ClassSerializers.String2ObjcecBase64<C_JsonInfo_Result>(b64, true).msg);
            // Without the flag, Object2StringBase64 gives exactly the plain JSON, so the flag
            // alone switches the encoding on.
            Assert.Equal(s, ClassSerializers.Object2StringBase64(r));
            // A null object gives "", and an empty string gives a null object rather than an
            // exception.
            Assert.Equal("", ClassSerializers.Object2String(null));
            Assert.Null(ClassSerializers.String2Objcec<C_JsonInfo_Result>("", true));
            var list = new List<string> { "a", "乙" };
            Assert.Equal(list, ClassSerializers.DeSerializeClass<List<string>>(ClassSerializers.SerializeClass(list)));
            // Binary deserialization of text that is not a serialized payload yields null.
            Assert.Null(ClassSerializers.DeSerializeClass<List<string>>("bad"));
            var m = B_JsonHelper.DataContractJsonDeserialize<M_Message>(B_JsonHelper.DataContractJsonSerialize(new M_Message(true, "好", "x")));
            Assert.True(m.success);
            Assert.Equal("好", m.msg);
            Assert.Equal("x", m.Extra);
        }

        [Fact]
        public void Datatable_becomes_json_ready()
        {
            var dt = new DataTable("t");
            dt.Columns.Add("id", typeof(long));
            dt.Columns.Add("at", typeof(DateTime));
            dt.Columns.Add("f", typeof(float));
            dt.Columns.Add("n", typeof(int));
            dt.Rows.Add(5L, new DateTime(2024, 1, 2), 1.5f, 7);
            DataTable j = DataFuns.Datatable2JsonDt(dt);
            // The long and DateTime columns become strings while the int column stays, so the JSON
            // quotes 5 and leaves 7 bare. The source table keeps its long column, so the caller's
            // schema is not changed, and null input gives null.
            Assert.Equal(typeof(string), j.Columns["id"].DataType);
            Assert.Equal(typeof(string), j.Columns["at"].DataType);
            Assert.Equal(typeof(int), j.Columns["n"].DataType);
            string json = ClassSerializers.Object2String(j);
            Assert.Contains("\"id\":\"5\"", json);
            Assert.Contains("\"n\":7", json);
            Assert.Equal(typeof(long), dt.Columns["id"].DataType);
            Assert.Null(DataFuns.Datatable2JsonDt(null));
        }

        [Fact]
        public void Xml_document_is_built_saved_and_loaded()
        {
            using (var d = new TempDir())
            {
                // Each pass runs the whole build, save and reload cycle for one encoding, writing
                // to a file named after it.
                foreach (var enc in new[] { Encoding.UTF8, Encoding.GetEncoding("GB2312") })
                {
                    var x = new Xml("exam", enc);
                    var q = x.AppendChild("q", "题1");
                    x.AddAttribute(q, "id", "7");
                    // AddAttribute throws if the attribute already exists. SetAttributeValue only
                    // changes an existing attribute and answers false for a missing name.
                    Assert.ThrowsAny<Exception>(() => x.AddAttribute(q, "id", "8"));
                    Assert.True(x.SetAttributeValue(q.Attributes, "id", "8"));
                    Assert.False(x.SetAttributeValue(q.Attributes, "no", "8"));
                    x.AddChild(q, "sub", "子");
                    // Child lookup by name ignores case. A missing name gives null from the lookup
                    // and "" from GetNodeValue.
                    Assert.Same(q, x.FindChildNodeByName(x.root, "Q"));
                    Assert.Null(x.FindChildNodeByName(x.root, "none"));
                    Assert.Equal("", x.GetNodeValue("none"));
                    string f = d.F(enc.WebName + ".xml");
                    // The target already holds text, so SaveXml must replace it.
                    File.WriteAllText(f, "old");
                    Assert.True(x.SaveXml(f));
                    var y = new Xml();
                    y.Load(f, "exam");
                    // GetNodeValue returns the node's whole inner text: its own text followed by
                    // the child's.
                    Assert.Equal("题1子", y.GetNodeValue("q"));
                    Assert.Equal("8", y.root.FirstChild.Attributes["id"].Value);
                    var z = new Xml("exam");
                    // An Xml built with a root name loads without being given the name again.
                    z.Load(f);
                    Assert.Equal("exam", z.root.Name);
                    Assert.Contains("<sub>子</sub>", z.ReadXML(f, enc));
                    var w = new Xml("exam");
                    w.LoadXml(x.ToString(), enc);
                    Assert.Equal("题1子", w.GetNodeValue("q"));
                }
                var c = new Xml();
                c.CreateRoot("r");
                c.AppendChild("a", "1");
                // ToString gives bare markup with no XML declaration.
                Assert.Equal("<r><a>1</a></r>", c.ToString());
                // A second root is refused, as are a missing file and malformed markup, and the
                // failed LoadXml leaves root null.
                Assert.ThrowsAny<Exception>(() => c.CreateRoot("again"));
                Assert.ThrowsAny<Exception>(() => new Xml().Load(d.F("none.xml")));
                var bad = new Xml();
                Assert.ThrowsAny<Exception>(() => bad.LoadXml("<a>", Encoding.UTF8));
                Assert.Null(bad.root);
            }
        }

        [Fact]
        public void Url_parameters_build_parse_and_look_up()
        {
            // Arguments alternate name and value, giving three items.
            var p = new UrlParam("uid", "s01@sch", "exam", "考试 1", "n", "a=b&c|d");
            string s = p.to_urlparam();
            // The packed string hides the values, and it parses both as produced and after one
            // more URL decoding.
            Assert.DoesNotContain("s01", s);
            foreach (string got in new[] { s, HttpUtility.UrlDecode(s) })
            {
                var q = new UrlParam();
                q.init_urlparam(got);
                Assert.Equal(3, q.itemlst.Count);
                Assert.Equal("s01@sch", q.getValue("uid"));
                Assert.Equal("考试 1", q.getValue("exam"));
                Assert.Equal("a=b&c|d", q.getValue("n"));
            }
            // additem replaces the value of an existing name and appends new names, so only "k"
            // raises the count from 3 to 4.
            p.additem("uid", "t02", "k", "");
            Assert.Equal(4, p.itemlst.Count);
            Assert.Equal("t02", p.getValue("uid"));
            Assert.Equal("", p.getValue("k"));
            Assert.Equal("", p.getValue("none"));
            // An empty value, an unknown name and an empty name all read as "".
            Assert.Equal("", p.getValue(""));
            var e = new UrlParam();
            // Null, unreadable text and the packing of an empty UrlParam all leave the item list
            // empty.
            e.init_urlparam(null);
            e.init_urlparam("garbage%%");
            e.init_urlparam(new UrlParam().to_urlparam());
            Assert.Empty(e.itemlst);
        }

        [Fact]
        public void Upload_parameters_round_trip_through_a_query_string()
        {
            var u = new UpParam { save_path = "/up/files", ext_list = "doc|xls", max_size = 2048, userid = "t01", up_title = "作业", savefile_name = "a.doc", update_sql = "update t set f=@f" };
            string pa = u.get_uppa();
            var v = new UpParam();
            // ParseQueryString URL-decodes the value once, as a request would, before initparam
            // reads it.
            Assert.True(v.initparam(HttpUtility.ParseQueryString("pa=" + pa)["pa"]));
            Assert.Equal(u.save_path, v.save_path);
            Assert.Equal(u.ext_list, v.ext_list);
            Assert.Equal(u.savefile_name, v.savefile_name);
            Assert.Equal(u.update_sql, v.update_sql);
            Assert.Equal(2048, v.max_size);
            Assert.Equal("t01", v.userid);
            Assert.Equal("作业", v.up_title);
            // The pipe-separated extension list is exposed comma-separated.
            Assert.Equal("doc,xls", v.P_EXT_LIST_STR);
            // A failed parse returns false and resets save_path to "".
            Assert.False(v.initparam("junk"));
            Assert.Equal("", v.save_path);
            // An empty user id or a max_size of 0 also makes initparam fail.
            u.userid = "";
            Assert.False(v.initparam(HttpUtility.UrlDecode(u.get_uppa())));
            u.userid = "t01"; u.max_size = 0;
            Assert.False(v.initparam(HttpUtility.UrlDecode(u.get_uppa())));
        }
    }
}
