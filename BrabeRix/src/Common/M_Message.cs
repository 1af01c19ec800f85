/*
 * Reply objects carry a success flag, a message and an Extra string; M_MessageData adds an
 * ArrayList payload, and M_MessageDataStr adds two text fields. Every subclass constructor first
 * runs the parameterless base constructor, then overwrites the fields it sets.
 */
using System.Collections;

namespace BrabeRix.Common
{
    public class M_Message
    {
        public bool success{ get; set; }
        public string Extra { get; set; }
        public string msg { get; set; }

        public M_Message()
        {
            // Extra is left null here, while the other constructors set it to a string.
            success = false;
            msg = "";
        }

        /// <summary>
        /// When bkpa is omitted, Extra becomes an empty string rather than null.
        /// </summary>
        public M_Message(bool success, string msg, string bkpa = "")
        {
            this.success = success;
            this.msg = msg;
            this.Extra = bkpa;
        }
    }

    public class M_MessageData : M_Message
    {
        public ArrayList dataList;

        /// <summary>
        /// Neither constructor of this class sets Extra, so it stays null from the base
        /// constructor.
        /// </summary>
        public M_MessageData()
        {
            dataList = new ArrayList();
            success = false;
            msg = "";
        }

        public M_MessageData(bool success, string msg)
        {
            // dataList is always created, so a reply always carries a list, even an empty one.
            dataList = new ArrayList();
            this.success = success;
            this.msg = msg;
        }
    }


    public class M_MessageDataStr : M_Message
    {
        public string data1, data2;

        /// <summary>
        /// Unlike the base default, every string field starts empty, so none is null.
        /// </summary>
        public M_MessageDataStr()
        {
            data1 = "";
            data2 = "";
            success = false;
            msg = "";
            Extra = "";
        }

        public M_MessageDataStr(bool success, string msg, string bkpa = "",string data1 = "" ,string data2="")
        {
            this.success = success;
            this.msg = msg;
            this.Extra = bkpa;
            this.data1 = data1;
            this.data2 = data2;
        }
    }
}
