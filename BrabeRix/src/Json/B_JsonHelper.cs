/*
 * Converts between objects and UTF-8 JSON text with DataContractJsonSerializer. Both directions
 * build the serializer from the compile-time type argument T, so the same T should be used to read
 * back what was written.
 */
using System.Linq;
using System.Text;
using System.IO;
using System.Runtime.Serialization.Json;

namespace BrabeRix.Json
{
    public static class B_JsonHelper
    {
        /// <summary>
        /// 对象序列化为JSON字符串
        /// </summary>
        /// <typeparam name="T">对象类型</typeparam>
        /// <param name="jsonObject">序列化对象</param>
        /// <returns>JSON字符串</returns>
        public static string DataContractJsonSerialize<T>(T jsonObject)
        {
            DataContractJsonSerializer serializer = new DataContractJsonSerializer(typeof(T));
            string result = null;
            using (System.IO.MemoryStream ms = new System.IO.MemoryStream())
            {
                serializer.WriteObject(ms, jsonObject);
                // WriteObject emits UTF-8 bytes, which are decoded here into the returned string.
                result = Encoding.UTF8.GetString(ms.ToArray());
                ms.Close();
            }
            return result;
        }

        /// <summary>
        /// JSON字符串反序化为对象
        /// </summary>
        /// <typeparam name="T">对象类型</typeparam>
        /// <param name="json">json字符串</param>
        /// <returns>对象</returns>
        public static T DataContractJsonDeserialize<T>(string json)
        {
            DataContractJsonSerializer serializer = new DataContractJsonSerializer(typeof(T));
            T result = default(T);
            // A null json makes GetBytes throw ArgumentNullException. Malformed JSON surfaces as
            // an exception from ReadObject rather than as default(T).
            using (MemoryStream ms = new MemoryStream(Encoding.UTF8.GetBytes(json)))
            {
                result = (T)serializer.ReadObject(ms);
                ms.Close();
            }
            return result;
        }
    }
}
