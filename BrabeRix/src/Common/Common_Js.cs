/*
 * Holds two helpers: UrlParam, an ordered list of key/value items that is parsed from and turned
 * back into one encoded parameter string, and Xml, a wrapper around one XmlDocument and its
 * current root element. UrlParam keeps keys unique because every add goes through i_exist, so a
 * repeated key overwrites the stored value instead of appending. Xml's loaders and create_xml_root
 * fill xdoc and then look up root by the name in root_lab. GetNodeValue and AppendChild work under
 * that root, so a loader, create_xml_root or CreateRoot must run first. Most Xml members wrap
 * their body in try/catch and rethrow, and the loaders replace the original error with a generic
 * message.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Web;
using System.Web.SessionState;
using System.Xml;
using Newtonsoft.Json.Linq;


namespace BrabeRix.Common
{
    /// <summary>
    /// Url参数对象
    /// </summary>
    public partial class UrlParam
    {

        #region var

        /// <summary>
        /// Items in insertion order; keys are unique only when items are added through additem,
        /// since the list is public and can be changed directly.
        /// </summary>
        public List<M_UrlItem> itemlst;//小项列表

        #endregion

        #region function
        /// <summary>
        /// 构造
        /// </summary>
        public UrlParam()
        {
            itemlst = new List<M_UrlItem>();
        }

        /// <summary>
        /// 构造句构
        /// </summary>
        public UrlParam(string key1, string kval1)
        {
            // Every constructor creates the list before adding, so additem never sees a null list.
            itemlst = new List<M_UrlItem>();
            additem(key1, kval1);
        }

        public UrlParam(string key1, string kval1,
                        string key2, string kval2,
                        string key3, string kval3,
                        string key4, string kval4,
                        string key5, string kval5
                        )
        {
            itemlst = new List<M_UrlItem>();
            // Pairs are added left to right, so a key repeated among the arguments ends with the
            // later value.
            additem(key1, kval1, key2, kval2, key3, kval3, key4, kval4, key5, kval5);
        }

        public UrlParam(string key1, string kval1,
                        string key2, string kval2,
                        string key3, string kval3,
                        string key4, string kval4
                        )
        {
            itemlst = new List<M_UrlItem>();
            additem(key1, kval1, key2, kval2, key3, kval3, key4, kval4);
        }


        public UrlParam(string key1, string kval1,
                        string key2, string kval2,
                        string key3, string kval3
                        )
        {
            itemlst = new List<M_UrlItem>();
            additem(key1, kval1, key2, kval2, key3, kval3);
        }
        public UrlParam(string key1, string kval1,
                        string key2, string kval2
                        )
        {
            itemlst = new List<M_UrlItem>();
            additem(key1, kval1, key2, kval2);
        }
        /// <summary>
        /// Each pair goes through the single-pair overload in order. For example,
        /// additem("a","1","b","2","a","3",...) leaves "a" at its first position with value "3".
        /// </summary>
        public void additem(string key1, string kval1,
                        string key2, string kval2,
                        string key3, string kval3,
                        string key4, string kval4,
                        string key5, string kval5
                        )
        {
            additem(key1, kval1);
            additem(key2, kval2);
            additem(key3, kval3);
            additem(key4, kval4);
            additem(key5, kval5);
        }

        public void additem(string key1, string kval1,
                        string key2, string kval2,
                        string key3, string kval3,
                        string key4, string kval4
                        )
        {
            additem(key1, kval1);
            additem(key2, kval2);
            additem(key3, kval3);
            additem(key4, kval4);
        }


        public void additem(string key1, string kval1,
                        string key2, string kval2,
                        string key3, string kval3
                        )
        {
            additem(key1, kval1);
            additem(key2, kval2);
            additem(key3, kval3);
        }
        public void additem(string key1, string kval1,
                        string key2, string kval2
                        )
        {
            additem(key1, kval1);
            additem(key2, kval2);
        }



        /// <summary>
        /// Wraps the pair in a new M_UrlItem so that duplicate handling lives only in
        /// additem(M_UrlItem).
        /// </summary>
        public void additem(string key1, string kval1)
        {
            M_UrlItem m = new M_UrlItem();
            m.keyname = key1;
            m.keyvalue = kval1;
            additem(m);
        }
        /// <summary>
        /// 增加小项/有同名会覆盖原Key
        /// </summary>
        /// <param name="item">小项</param>
        public void additem(M_UrlItem item)
        {
            // i_exist compares keys exactly and case-sensitively, so "Id" and "id" are stored as
            // separate items.
            int i = i_exist(item.keyname);
            if (i >= 0)
            {
                // Only the value is copied into the existing item. The item passed in is not
                // stored, and the key keeps its original position.
                itemlst[i].keyvalue = item.keyvalue;
            }
            else
            {
                itemlst.Add(item);
            }
        }

        /// <summary>
        /// Merges parsed items into the current list without clearing it first, so keys already
        /// present are overwritten and others stay.
        /// </summary>
        public void init_urlparam(string param)
        {
            // A null input is treated as an empty string so that Contains and the converters get a
            // string.
            if (param == null) param = "";
            // The URL-decoding step runs first only when the raw text contains the literal
            // sequence %7F; otherwise the page decoding sees the input unchanged.
            String s = param.Contains("%7F") ? Converter.to_str_url_pagedecode(param) : param;

            String m1decode = Converter.to_str_decode_page(s);
            // If page decoding yields nothing, the input is decoded again, this time always
            // URL-decoding first. This covers input whose encoded form lacked the %7F marker.
            if (m1decode.Length < 1)
            {
                m1decode = Converter.to_str_url_pagedecode(param);
                m1decode = Converter.to_str_decode_page(m1decode);
            }
            // Items are separated by the U+0004 character; each piece is parsed by
            // M_UrlItem.init_str.
            String[] itemarray = m1decode.Split('\u0004');
            foreach (String item in itemarray)
            {
                M_UrlItem m2 = new M_UrlItem();
                m2.init_str(item);
                // Pieces whose parsed key is empty are skipped, so stray separators add no item.
                if (m2.keyname.Length > 0)
                {
                    // Going through additem means a key appearing twice in the string keeps the
                    // last value, at the position where it first appeared.
                    this.additem(m2);
                }
            }
        }
        /// <summary>
        /// 生成memo1param值
        /// </summary>
        /// <returns>返回memo1param值</returns>
        public string to_urlparam()
        {
            // Items are joined in list order with param_item_sep, and the result is then
            // page-encoded and URL-encoded. This is the reverse order of the decoding steps in
            // init_urlparam.
            String param = "";
            foreach (M_UrlItem i in itemlst)
            {
                // The separator goes only between items, so an empty list gives an empty string
                // before encoding.
                if (param.Length > 0) param = param + param_item_sep;
                param = param + i.to_str();
            }
            String o = Converter.to_str_encode_page(param);
            o = Converter.to_str_url_pageencode(o);
            return o;
        }
        /// <summary>
        /// 寻找Key是否已存在
        /// </summary>
        /// <param name="keyname">key</param>
        /// <returns>找到往往Key下标/否则返回-1</returns>
        public int i_exist(string keyname = "")
        {
            // Linear scan that returns the first matching index; with unique keys this is the only
            // match.
            for (int i = 0; i < this.itemlst.Count; i++)
            {
                M_UrlItem _item = this.itemlst[i];
                if (_item.keyname == keyname)
                    return i;
            }
            return -1;
        }
        /// <summary>
        /// 获取keyname的keyvalue
        /// </summary>
        /// <param name="keyname">keyname</param>
        /// <returns>无关键字返回:空串/否则返回关联的Value</returns>
        public string getValue(string keyname = "")
        {
            // An empty key returns "" without searching. A missing key also returns "", so a key
            // stored with an empty value cannot be told apart from an absent one.
            if (keyname.Length < 1)
                return "";
            else
            {
                int i = i_exist(keyname);
                if (i < 0)
                {
                    return "";
                }
                else
                {
                    return itemlst[i].keyvalue;
                }
            }
        }

        #endregion
    }


    /// <summary>
    /// This class treats XML string
    /// </summary>
    public class Xml
    {
        #region Error list
        public List<string> err_list;
        #endregion
        /// <summary>
        /// Set to false by every constructor; the shown methods do not read it.
        /// </summary>
        public bool ENCODE;
        /// <summary>
        /// All nodes and attributes must be created from this document, because the XML library
        /// rejects appending nodes owned by another document.
        /// </summary>
        public XmlDocument xdoc;
        /// <summary>
        /// Set by CreateRoot, create_xml_root and the loaders. It stays null until one of them
        /// succeeds, or when no top-level element named root_lab exists.
        /// </summary>
        public XmlElement root;
        /// <summary>
        /// Name passed to SelectSingleNode after loading; as a bare name it matches only a
        /// top-level element of that name.
        /// </summary>
        public string root_lab;
        public Xml()
        {
            err_list = new List<string>();
            ENCODE = false;
            xdoc = new XmlDocument();
            // With no resolver, loading does not fetch external DTDs or entities referenced by the
            // XML.
            xdoc.XmlResolver = null;
            root_lab = "xml";
        }
        /// <summary>
        /// Only records the root name; the document stays empty and root stays null until a load or
        /// CreateRoot call.
        /// </summary>
        public Xml(string root_lab)
        {
            err_list = new List<string>();
            ENCODE = false;
            xdoc = new XmlDocument();
            xdoc.XmlResolver = null;
            this.root_lab = "xml";
            try
            {
                this.root_lab = root_lab;
            }
            catch (Exception e)
            {
                throw e;
            }
        }
        /// <summary>
        /// Builds and loads a document holding only an empty root element through create_xml_root,
        /// so root is ready for AppendChild straight away.
        /// </summary>
        public Xml(string root_lab, Encoding encode)
        {
            err_list = new List<string>();
            ENCODE = false;
            xdoc = new XmlDocument();
            xdoc.XmlResolver = null;
            this.root_lab = "xml";
            try
            {
                this.create_xml_root(root_lab, encode);
            }
            catch (Exception e)
            {
                throw e;
            }

        }
        #region Load XmlFile

        /// <summary>
        /// Returns the file's text via IO.readfile without parsing it or touching xdoc; any failure
        /// becomes one generic exception.
        /// </summary>
        public string ReadXML(string xmlfile, Encoding encode)
        {
            try
            {
                return IO.readfile(xmlfile, encode);
            }
            catch
            {
                throw new Exception("加载Xml文件错误");
            }
        }

        public void Load(string xmlfilename)
        {
            try
            {
                xdoc.Load(xmlfilename);
                // The cast gives null when no top-level element named root_lab exists. If loading
                // throws, root keeps its earlier value, because this overload does not reset it.
                root = (XmlElement)xdoc.SelectSingleNode(root_lab);
            }
            catch
            {
                throw new Exception("加载Xml文件错误");
            }
        }
        public void Load(string xmlfilename, string root_lab)
        {
            try
            {
                // The new label is stored before loading, so it stays in root_lab even when
                // loading fails.
                this.root_lab = root_lab;
                xdoc.Load(xmlfilename);
                root = (XmlElement)xdoc.SelectSingleNode(this.root_lab);
            }
            catch
            {
                root = null;
                throw new Exception("加载Xml文件错误");
            }
        }
        public void LoadXml(string xml_content, Encoding encode)
        {
            try
            {
                // The text is turned into bytes with the given encoding and parsed from a stream,
                // so the encoding named in any XML declaration should match encode.
                System.IO.Stream s = new System.IO.MemoryStream(encode.GetBytes(xml_content));
                xdoc.Load(s);
                s.Close();
                // On success root is looked up by root_lab; on any failure the catch below sets
                // root to null.
                root = (XmlElement)xdoc.SelectSingleNode(root_lab);
            }
            catch
            {
                root = null;
                throw new Exception("加载Xml Content 错误");
            }

        }
        #endregion

        #region GetNodeValue
        public string GetNodeValue(string nodename)
        {
            try
            {
                // root must be set, or the access throws. The lookup goes through the XmlNodeList
                // overload, which matches direct children by exact, case-sensitive LocalName and
                // returns the first one.
                XmlNode thisnode = FindChildNodeByName(root.ChildNodes, nodename);
                // A missing child gives an empty string rather than null.
                if (thisnode == null) return "";
                return thisnode.InnerText;
            }
            catch (Exception e)
            {
                throw e;
            }
        }
        #endregion

        #region CreateRoot AddChild AddAttribute

        /// <summary>
        /// XmlDocument allows only one document element, so this throws if the document already has
        /// one. root_lab is not changed here.
        /// </summary>
        public void CreateRoot(string rootName)
        {
            try
            {
                XmlElement xe = xdoc.CreateElement(rootName);
                xdoc.AppendChild(xe);
                root = xe;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        public XmlElement AppendChild(string addname, string addvalue)
        {
            try
            {
                // Adds a direct child of root holding text; root must be set.
                return this.AddChild(this.root, addname, addvalue);
            }
            catch (Exception e)
            {
                throw e;
            }
        }
        #endregion

        public override string ToString()
        {
            try
            {
                // Serialized form of the whole document, including any XML declaration loaded or
                // created earlier.
                return xdoc.OuterXml;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        #region Help function
        /// <summary>
        ///  Create a Child Element
        /// </summary>
        public XmlElement AddChild(XmlElement xe,
                                                   string sField, string sValue)
        {
            try
            {
                XmlElement xenew = xdoc.CreateElement(sField);
                // InnerText stores the value as text, so characters such as < and & are escaped
                // when serialized.
                xenew.InnerText = sValue;
                xe.AppendChild(xenew);
                return xenew;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// xd must be the document that owns xe, because AppendChild rejects nodes created by a
        /// different document.
        /// </summary>
        protected XmlElement AddChild(XmlElement xe, XmlDocument xd,
                                                   string sField)
        {
            try
            {
                XmlElement xenew = xd.CreateElement(sField);
                xe.AppendChild(xenew);
                return xenew;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Add Attribute on A Element
        /// </summary>
        public void AddAttribute(XmlElement xe, string attribute_name, string attribute_value)
        {
            try
            {
                // GetAttributeValue returns null only when the attribute is absent, so an existing
                // attribute with an empty value still counts as present and causes the throw.
                string s = GetAttributeValue(xe.Attributes, attribute_name);
                if (s != null)
                {
                    throw new Exception("指定的属性已存在" + attribute_name);
                }
                XmlAttribute at = this.xdoc.CreateAttribute(attribute_name);
                at.Value = attribute_value;
                xe.Attributes.Append(at);

            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Add Attribute on A Element
        /// </summary>
        protected void AddAttribute(XmlDocument xdoc, XmlElement xe, string attribute_name, string attribute_value)
        {
            try
            {
                // Checks xe for null first so the failure gives its own message instead of a null
                // dereference.
                if (xe == null) throw new Exception("节点为空");
                string s = GetAttributeValue(xe.Attributes, attribute_name);
                if (s != null)
                {
                    throw new Exception("指定的属性已存在" + attribute_name);
                }
                XmlAttribute at = xdoc.CreateAttribute(attribute_name);
                at.Value = attribute_value;
                xe.Attributes.Append(at);

            }
            catch (Exception e)
            {
                throw e;
            }
        }

        /// <summary>
        /// Get a XmlElement By the name of Child name
        /// </summary>
        public XmlElement FindChildNodeByName(XmlElement emt, string childnodename)
        {
            try
            {
                if (emt == null) throw new Exception("指定节点为空");
                for (int i = 0; i < emt.ChildNodes.Count; i++)
                {
                    XmlElement xchild = emt.ChildNodes[i] as XmlElement;
                    // Unlike the XmlNodeList overload, this compares Name case-insensitively and
                    // skips non-element nodes such as text or comments.
                    if (xchild != null && xchild.Name.ToLower().Equals(childnodename.ToLower()))
                    {
                        return xchild;
                    }
                }
                return null;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        protected XmlNode FindChildNodeByName(XmlNodeList xnl, string nodename)
        {
            try
            {
                if (xnl == null) throw new Exception("节点列表为空");
                for (int i = 0; i < xnl.Count; i++)
                {
                    // Exact, case-sensitive comparison on LocalName, so prefixes are ignored. Any
                    // node type can match, not only elements.
                    if (xnl.Item(i).LocalName == nodename) return xnl.Item(i);
                }
                return null;
            }
            catch (Exception e)
            {
                throw e;
            }
        }
        protected string GetAttributeValue(XmlAttributeCollection xac, string attribute_name)
        {
            try
            {
                if (xac == null) throw new Exception("无属性对象实例为空");
                for (int i = 0; i < xac.Count; i++)
                {
                    // Returns the first attribute whose LocalName matches, so attributes with the
                    // same local name under different namespaces cannot be told apart.
                    if (xac.Item(i).LocalName == attribute_name) return xac.Item(i).Value;
                }
                return null;
            }
            catch (Exception e)
            {
                throw e;
            }
        }
        protected string GetTxtByNodeName(XmlNodeList xnl, string nodename)
        {
            try
            {
                if (xnl == null) throw new Exception("节点对象为空");
                for (int i = 0; i < xnl.Count; i++)
                {
                    // Returns null when nothing matches, unlike GetNodeValue, which returns "".
                    if (xnl.Item(i).LocalName == nodename) return xnl.Item(i).InnerText;
                }
                return null;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        protected bool SetNoteValue(XmlNodeList xnl, string nodename, string nodevalue)
        {
            try
            {
                if (xnl == null) throw new Exception("节点对象为空");
                for (int i = 0; i < xnl.Count; i++)
                {
                    // Only the first node with this name is updated; the return value tells
                    // whether any node matched.
                    if (xnl.Item(i).LocalName == nodename)
                    {
                        xnl.Item(i).InnerText = nodevalue;
                        return true;
                    }
                }
                return false;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        public bool SetAttributeValue(XmlAttributeCollection xac, string attribute_name, string attribute_value)
        {
            try
            {
                // xac must not be null, since there is no guard here. No attribute is created when
                // none matches, and false is returned.
                for (int i = 0; i < xac.Count; i++)
                {
                    if (xac.Item(i).LocalName == attribute_name)
                    {
                        xac.Item(i).Value = attribute_value;
                        return true;
                    }
                }
                return false;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        protected XmlNode FindChildNodeByAttribute(XmlNodeList xnl, string attribute_name, string attribute_value)
        {
            try
            {
                if (xnl == null) throw new Exception("节点列表为空");
                string av = "";
                for (int i = 0; i < xnl.Count; i++)
                {
                    // Each node's Attributes is passed to GetAttributeValue, which throws on null.
                    // Nodes without an attribute collection, such as text nodes, therefore stop
                    // the search with an exception, so the list should hold only elements.
                    av = GetAttributeValue(xnl.Item(i).Attributes, attribute_name);
                    if (av != null)
                    {
                        if (av == attribute_value) return xnl.Item(i);
                    }
                }
                return null;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        #endregion

        #region  create_xml_root
        /// <summary>
        /// Builds the same text as create_xml_root but leaves xdoc, root and root_lab unchanged.
        /// For root_lab "order" and UTF-8 it gives &lt;?xml version="1.0" encoding="utf-8"
        /// ?&gt;&lt;order&gt;&lt;/order&gt;.
        /// </summary>
        public string make_xml_head_txt(string root_lab, Encoding encode)
        {
            try
            {
                string s = "<?xml version=\"1.0\" encoding=\"" + encode.WebName + "\" ?>";
                s += "<" + root_lab + ">";
                s += "</" + root_lab + ">";
                return s;
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        public string create_xml_root(string root_lab, Encoding encode)
        {
            try
            {
                if (root_lab == null) throw new Exception("节点名不能为空");
                // root_lab is updated before loading so that LoadXml finds the element just
                // written into the text.
                this.root_lab = root_lab;
                string summaryXmlBufStr = "<?xml version=\"1.0\" encoding=\"" + encode.WebName + "\" ?>";
                summaryXmlBufStr += "<" + root_lab + ">";
                summaryXmlBufStr += "</" + root_lab + ">";
                // The declaration names encode.WebName and LoadXml encodes the text with the same
                // encoding, so the bytes and the declaration match.
                LoadXml(summaryXmlBufStr, encode);
                return summaryXmlBufStr;
            }
            catch (Exception e)
            {
                throw e;
            }
        }
        public bool SaveXml(string filefullname)
        {
            try
            {

                // Any existing file is removed first through IO.delete_file, so the result reports
                // whether Save actually produced the file.
                if (System.IO.File.Exists(filefullname)) IO.delete_file(filefullname);
                this.xdoc.Save(filefullname);
                if (System.IO.File.Exists(filefullname)) return (true);
                else return (false);
            }
            catch (Exception e)
            {
                throw e;
            }
        }
        #endregion
    }

}
