/*
 * Converts objects to and from strings in two ways: JSON text produced by Newtonsoft.Json, with an
 * optional extra pass through Converter methods, and BinaryFormatter bytes carried as a Base64
 * string. Each JSON writer has a matching reader that undoes the same Converter step, so a string
 * must be read back with the same method pair and the same bencode value it was written with.
 * SerializeClass and DeSerializeClass wrap the stream-based binary pair; the JSON readers let
 * exceptions out, while DeSerializeClass turns any failure into default(T).
 */
using System;
using System.Linq;
using System.IO;
using Newtonsoft.Json;
using System.Runtime.Serialization.Formatters.Binary;

namespace BrabeRix.Common
{
    /// <summary>
    /// 对象/集合 转换成 Base64String 字符串
    /// </summary>
    public class ClassSerializers
    {
        /// <summary>
        /// 对象 序列化为 json 字符串
        /// </summary>
        /// <param name="request">需序列化的对象</param>
        public static string Object2String(object request, bool bencode = false)
        {
            try
            {
                // A null object becomes the empty string, which String2Objcec turns back into
                // default(T), so null survives a round trip.
                if (request == null) return "";

                string response = JsonConvert.SerializeObject(request);

                if (bencode) response = Converter.to_str_encode_db(response);

                return response;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// json 转换为 对象 
        /// </summary>
        public static T String2Objcec<T>(string data, bool bencode = false)
        {
            try
            {
                // Decoding runs only for non-empty input, so an empty or null string goes straight
                // to default(T) without calling Converter.
                if ((bencode) && (data != null) && (data != ""))
                {
                    data = Converter.to_str_decode_db(data);
                }

                // Checked after decoding as well, so text that decodes to empty also yields
                // default(T), such as null for classes or 0 for int.
                if ((data == null) || (data == ""))
                {
                    return default(T);
                }

                // Malformed JSON or JSON that does not fit T throws here, and the catch below
                // passes the exception on.
                T t = Newtonsoft.Json.JsonConvert.DeserializeObject<T>(data);

                return t;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        public static string Object2StringBase64(object request, bool bencode = false)
        {
            try
            {
                if (request == null) return "";

                string response = JsonConvert.SerializeObject(request);

                if (bencode) response = Converter.to_str_encodebase64_db(response);

                return response;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// json 转换为 对象 
        /// </summary>
        public static T String2ObjcecBase64<T>(string data, bool bencode = false)
        {
            try
            {
                if ((bencode) && (data != null) && (data != ""))
                {
                    // Must be the counterpart of the call made by Object2StringBase64 with bencode
                    // set, or the JSON parse below fails.
                    data = Converter.to_str_decodebase64_db(data);
                }

                if ((data == null) || (data == ""))
                {
                    return default(T);
                }

                T t = Newtonsoft.Json.JsonConvert.DeserializeObject<T>(data);

                return t;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }




        /// <summary>
        /// 将一个对象按照二进制序列化为一个memorysream  也可以对集合进行序列化 
        /// 这个memorystream在程序中间传递 或者可以存储在数据库中是 二进制的字段
        /// </summary>
        public static System.IO.MemoryStream SerializeBinary(object request)
        {
            BinaryFormatter bf = new BinaryFormatter();
            // The stream is returned with Position at its end; a caller that reads it directly
            // must rewind it first, as DeSerializeBinary does.
            MemoryStream memStream = new MemoryStream();
            bf.Serialize(memStream, request);
            return memStream;
        }

        /// <summary>
        /// 将一个序列化后的内存流还原
        /// </summary>
        public static object DeSerializeBinary(MemoryStream memStream)
        {
            // Rewinding lets a stream fresh from SerializeBinary be read from its first byte.
            memStream.Position = 0;
            BinaryFormatter deserializer = new BinaryFormatter();
            object newobj = deserializer.Deserialize(memStream);
            // The stream is closed here, so the caller cannot reuse it after this call.
            memStream.Close();
            return newobj;
        }

        /// <summary>
        /// 将一个类 序列化为String byte[]->string
        /// </summary>
        public static string SerializeClass<T>(T obj)
        {
            // ToArray copies the whole buffer whatever the Position, so the end position left by
            // SerializeBinary does not matter.
            byte[] binbuf = SerializeBinary(obj).ToArray();
            string sk = System.Convert.ToBase64String(binbuf);
            return sk;
        }

        /// <summary>
        /// 将一个序列化为string的类byte[] 反序列化  string->byte[]
        /// </summary>
        public static T DeSerializeClass<T>(string str)
        {
            try
            {
                byte[] buf = System.Convert.FromBase64String(str);
                // If the stored object is not a T, the cast throws and the catch below returns
                // default(T).
                T obj = (T)DeSerializeBinary(new MemoryStream(buf));
                return obj;
            }
            catch
            {
                // Bad Base64, a null string, an unreadable payload or a wrong type all end here.
                return default(T);
            }
        }
    }

}
