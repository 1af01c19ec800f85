/*
 * Encrypts and decrypts strings with single DES in two formats. EncodeDES and DecodeDES use the
 * first eight characters of the key as UTF-8 bytes, a fixed class-wide IV and Base64 text.
 * EncodeDESJava and DecodeDESJava URL-encode the text, use the eight-character key as both key and
 * IV, and carry the ciphertext as uppercase hex. Each decoder is the inverse of its matching
 * encoder.
 */
using System;
using System.Linq;
using System.Text;
using System.Security.Cryptography;
using System.IO;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using BrabeRix.Common;
using BrabeRix.Const;
namespace BrabeRix.Encode
{
    public class Des
    {
        ///   <summary>   
        ///   向量   
        ///   </summary>   
        private static Byte[] IV = { 0x12, 0x34, 0x56, 0x78, 0x90, 0xAB, 0xCD, 0xEF };
        ///   <summary>   
        ///   对字符串进行DES加密   
        ///   </summary>   
        ///   <param   name="Key">密钥,取前8位</param>   
        ///   <param   name="ClearText">待加密的字符串</param>   
        ///   <returns>加密后的字符串</returns>   
        public static String EncodeDES(String Key, String ClearText)
        {
            // Substring runs before the try, so a Key shorter than eight characters throws instead
            // of returning empty. Non-ASCII characters among those eight give more than eight
            // UTF-8 bytes, which the provider rejects inside the try, yielding String.Empty.
            Byte[] key = System.Text.Encoding.UTF8.GetBytes(Key.Substring(0, 8));
            Byte[] iv = IV;
            Byte[] inputByteArray = System.Text.Encoding.UTF8.GetBytes(ClearText);
            try
            {
                DESCryptoServiceProvider des = new DESCryptoServiceProvider();
                MemoryStream ms = new MemoryStream();
                CryptoStream cs = new CryptoStream(ms, des.CreateEncryptor(key, iv), CryptoStreamMode.Write);
                cs.Write(inputByteArray, 0, inputByteArray.Length);
                // FlushFinalBlock applies the provider's default PKCS7 padding and writes the last
                // block. For example, 5 input bytes become 8 cipher bytes, which Base64 turns into
                // 12 characters.
                cs.FlushFinalBlock();
                return Convert.ToBase64String(ms.ToArray());
            }
            catch
            {
                return String.Empty;
            }
        }

        ///   <summary>   
        ///   对DES加密后的字符串进行解密   
        ///   </summary>   
        ///   <param   name="Key">密钥,取前8位</param>   
        ///   <param   name="DecryptText">待解密的字符串</param>   
        ///   <returns>解密后的字符串</returns>   
        public static String DecodeDES(String Key, String DecryptText)
        {
            // Every step, including the key Substring and Base64 parsing, is inside the try. A
            // short key, malformed Base64 or a padding error from the wrong key all return
            // String.Empty, the same value that encrypted empty text decrypts to.
            try
            {
                Byte[] key = System.Text.Encoding.UTF8.GetBytes(Key.Substring(0, 8));
                Byte[] iv = IV;
                Byte[] inputByteArray = Convert.FromBase64String(DecryptText);
                DESCryptoServiceProvider des = new DESCryptoServiceProvider();
                MemoryStream ms = new MemoryStream();
                CryptoStream cs = new CryptoStream(ms, des.CreateDecryptor(key, iv), CryptoStreamMode.Write);
                cs.Write(inputByteArray, 0, inputByteArray.Length);
                cs.FlushFinalBlock();
                return System.Text.Encoding.UTF8.GetString(ms.ToArray());
            }
            catch
            {
                return String.Empty;
            }
        }


        public static string EncodeDESJava(string sKey, string pToEncrypt)
        {
            // URL-encoding leaves only ASCII characters, so the GB2312 step yields one byte per
            // character, and DecodeDESJava must UrlDecode after decrypting.
            pToEncrypt = HttpUtility.UrlEncode(pToEncrypt);
            DESCryptoServiceProvider des = new DESCryptoServiceProvider();
            Byte[] inputByteArray = System.Text.Encoding.GetEncoding("GB2312").GetBytes(pToEncrypt);
            // sKey must be exactly eight ASCII characters or setting Key throws, and nothing here
            // catches it.
            des.Key = System.Text.Encoding.ASCII.GetBytes(sKey);
            des.IV = System.Text.Encoding.ASCII.GetBytes(sKey);
            MemoryStream ms = new MemoryStream();
            CryptoStream cs = new CryptoStream(ms, des.CreateEncryptor(), CryptoStreamMode.Write);
            cs.Write(inputByteArray, 0, inputByteArray.Length);
            cs.FlushFinalBlock();
            StringBuilder ret = new StringBuilder();
            // Each cipher byte becomes two uppercase hex digits, e.g. 0x0A becomes "0A", so the
            // result is twice the cipher length.
            foreach (byte b in ms.ToArray())
            {
                ret.AppendFormat("{0:X2}", b);
            }
            return ret.ToString();
        }
        /// <summary>  
        ///   DES解密字符串 
        /// </summary>  
        /// <param name="sKey">解密密钥,要求为8位,和加密密钥相同</param>  
        /// <param name="pToDecrypt">待解密的字符串</param>  
        /// <returns>解密后的字符串</returns>  
        public static string DecodeDESJava(string sKey, string pToDecrypt)
        {
            DESCryptoServiceProvider des = new DESCryptoServiceProvider();
            // Integer division drops a trailing odd character, so "0A1" yields one byte; a non-hex
            // pair makes Convert.ToInt32 throw FormatException.
            byte[] inputByteArray = new byte[pToDecrypt.Length / 2];
            for (int x = 0; x < pToDecrypt.Length / 2; x++)
            {
                int i = (Convert.ToInt32(pToDecrypt.Substring(x * 2, 2), 16));
                inputByteArray[x] = (byte)i;
            }
            des.Key = System.Text.Encoding.ASCII.GetBytes(sKey);
            des.IV = System.Text.Encoding.ASCII.GetBytes(sKey);
            MemoryStream ms = new MemoryStream();
            CryptoStream cs = new CryptoStream(ms, des.CreateDecryptor(), CryptoStreamMode.Write);
            cs.Write(inputByteArray, 0, inputByteArray.Length);
            cs.FlushFinalBlock();
            // The decrypted bytes are read with the platform default encoding, then UrlDecode
            // reverses the first step of EncodeDESJava.
            return HttpUtility.UrlDecode(System.Text.Encoding.Default.GetString(ms.ToArray()));
        }
    }
}
