/*
 * Gives an MD5 digest of text as lowercase hex, and a reversible DES cipher whose key and IV are
 * the two halves of the MD5 of sKey. Ciphertext is uppercase hex from ToHex and is parsed back one
 * pair at a time on decryption.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace BrabeRix.Encode
{
    /// <summary>
    /// MD5摘要，以及以密钥的MD5为DES密钥/向量的可逆加解密（结果为十六进制）
    /// </summary>
    public class Md5
    {
        /// <summary>
        /// MD5摘要，32位小写十六进制；code为16时取中间16位
        /// </summary>
        public static String md5(String str, int code)
        {
            String hex = ToHex(MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(str))).ToLower();
            // For code 16 the middle 16 hex chars, digest bytes 4 to 11, are kept; any other code
            // gives all 32.
            return code == 16 ? hex.Substring(8, 16) : hex;
        }

        public static String MD5Encrypt(String pToEncrypt, String sKey)
        {
            Byte[] input = Encoding.UTF8.GetBytes(pToEncrypt);
            return ToHex(Transform(sKey, input, true));
        }

        public static String MD5Decrypt(String pToDecrypt, String sKey)
        {
            // Two hex chars make one byte, an odd final char is dropped by the halving, and a
            // non-hex pair throws.
            Byte[] input = new Byte[pToDecrypt.Length / 2];
            for (int i = 0; i < input.Length; i++)
                input[i] = Convert.ToByte(pToDecrypt.Substring(i * 2, 2), 16);
            return Encoding.UTF8.GetString(Transform(sKey, input, false));
        }

        private static Byte[] Transform(String sKey, Byte[] input, bool encode)
        {
            Byte[] h = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(sKey));
            Byte[] key = new Byte[8];
            Byte[] iv = new Byte[8];
            Array.Copy(h, 0, key, 0, 8);
            Array.Copy(h, 8, iv, 0, 8);
            // No mode or padding is set, so the provider defaults of CBC and PKCS7 apply.
            DESCryptoServiceProvider des = new DESCryptoServiceProvider();
            ICryptoTransform t = encode ? des.CreateEncryptor(key, iv) : des.CreateDecryptor(key, iv);
            return t.TransformFinalBlock(input, 0, input.Length);
        }

        private static String ToHex(Byte[] b)
        {
            StringBuilder ret = new StringBuilder();
            foreach (Byte x in b)
                ret.AppendFormat("{0:X2}", x);
            return ret.ToString();
        }
    }
}
