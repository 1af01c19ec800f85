/*
 * Holds upload settings and round-trips them through one string. get_uppa joins the fields and a
 * timestamp into eight pieces, encodes four of them and then the whole, and URL-encodes the
 * result. initparam decodes the whole, splits it on '|' into exactly eight pieces, decodes the
 * same four, and validates the fields with b_param_ok.
 */
using System;
using System.Web;
using BrabeRix.Common;
using BrabeRix.Const;

namespace BrabeRix.UpFile
{
    public class UpParam
    {
        public String save_path = "";
        public String ext_list = "";
        public Int64 max_size = 1000;
        public String userid = "";
        public String up_title = "";
        public String savefile_name = "";
        public String update_sql = "";

        /// <summary>
        /// Turns the '|' list into a comma list, so "jpg|png" becomes "jpg,png". A leading empty
        /// segment is dropped because rtns is still empty, and a null ext_list returns "".
        /// </summary>
        public String P_EXT_LIST_STR
        {
            get
            {
                try
                {
                    String[] x = ext_list.Split('|');
                    String rtns = "";
                    foreach (String i in x)
                    {
                        if (rtns == "")
                            rtns = i;
                        else
                            rtns = rtns + "," + i;

                    }
                    return rtns;
                }
                catch
                {
                    return "";
                }
            }
        }
        public void init()
        {
            save_path = "";
            ext_list = "";
            max_size = 1000;
            userid = "";
            up_title = "";
            savefile_name = "";
            update_sql = "";
        }

        public Boolean initparam(String pa)
        {
            init();
            String t = Converter.to_str_decode_page(pa);
            String[] pas = t.Split('|');
            // A wrong piece count returns false with every field left at its default.
            if (pas.Length != 8)
            {
                init();
                return false;
            }
            save_path = Converter.to_str_decode_page(pas[0]);
            ext_list = Converter.to_str_decode_page(pas[1]);
            savefile_name = Converter.to_str_decode_page(pas[2]);
            update_sql = Converter.to_str_decode_page(pas[3]);

            max_size = Converter.to_long_0(pas[4]);
            userid = Converter.to_str(pas[5]);
            up_title = Converter.to_str(pas[6]);
            // The eighth piece, the timestamp from get_uppa, is counted but never read.
            return b_param_ok();
        }

        public String get_uppa()
        {
            try
            {
                String p1 = Converter.to_str_encode_page(save_path);
                String p2 = Converter.to_str_encode_page(ext_list);
                String p5 = Converter.to_str_encode_page(savefile_name);
                String p6 = Converter.to_str_encode_page(update_sql);

                Int64 p3 = max_size;
                String p4 = userid;
                // userid and up_title skip the per-piece encoding, so a '|' inside either adds
                // pieces when initparam splits.
                String p7 = up_title;
                String p8 = Format.format_datetime(DateTime.Now, BtConst.CT_DT_FMT_19_1);
                String up_para = p1 + BtConst.CT_C_SEP_LEV1 + p2 + BtConst.CT_C_SEP_LEV1 + p5 + BtConst.CT_C_SEP_LEV1 + p6
                   + BtConst.CT_C_SEP_LEV1 + p3 + BtConst.CT_C_SEP_LEV1 + p4 + BtConst.CT_C_SEP_LEV1 + p7
                    + BtConst.CT_C_SEP_LEV1 + p8;
                up_para = Converter.to_str_encode_page(up_para);
                up_para = HttpUtility.UrlEncode(up_para);
                return up_para;

            }
            catch
            {
                // Any exception raised while building is replaced by a new Exception with a fixed
                // message.
                throw new Exception("参数为空");
            }
        }

        public Boolean b_param_ok()
        {
            try
            {
                // Null fields throw inside the try and yield false. Otherwise save_path and
                // ext_list need at least two characters, max_size at least 1, and userid at least
                // one character.
                if (save_path.Length < 2) return false;
                if ((ext_list.Length < 2 || ext_list.Split('|').Length < 1))
                    return false;
                if (max_size < 1) return false;
                if (userid.Length < 1) return false;
                return true;
            }
            catch
            {
                return false;
            }
        }

    }
}
