/*
 * Holds a JSON reply: a state code, a message, error text and an error flag, with empty defaults
 * from the no-argument constructor for deserializers.
 */
namespace BrabeRix.Common
{
    //json访问所返回的信息对象
    public class C_JsonInfo_Result
    {
        public int RetState;
        public string msg;
        public string err;
        public bool b_err;

        //<! 标准构造函数，方便Json转化
        public C_JsonInfo_Result()
        {
            RetState = 0;
            msg = "";
            err = "";
            b_err = false;
        }
        /// <summary>
        /// Always marks the result as an error; use the four-argument form for a success reply.
        /// </summary>
        public C_JsonInfo_Result(int retstate, string msg, string err)
        {
            RetState = retstate;
            this.msg = msg;
            this.err = err;
            b_err = true;
        }
        public C_JsonInfo_Result(int retstate, string msg, string err,bool b_err)
        {
            RetState = retstate;
            this.msg = msg;
            this.err = err;
            this.b_err = b_err;
        }
    }
}
