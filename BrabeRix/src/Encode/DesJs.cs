/*
 * Encrypts and decrypts text with DES in ECB mode with PKCS7 padding. Plaintext is UTF-8 and
 * ciphertext is Base64, and both public methods share Transform, which differs only in building an
 * encryptor or a decryptor.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace BrabeRix.Encode
{
    /// <summary>
    /// 与前端JS(CryptoJS.DES，ECB/Pkcs7)对应的DES加解密，密钥取前8位，结果为Base64
    /// </summary>
    public class DesJs
    {
        public static String DesEncode(String Key, String ClearText)
        {
            Byte[] input = Encoding.UTF8.GetBytes(ClearText);
            return Convert.ToBase64String(Transform(Key, input, true));
        }

        public static String DesDecode(String Key, String DecryptText)
        {
            Byte[] input = Convert.FromBase64String(DecryptText);
            return Encoding.UTF8.GetString(Transform(Key, input, false));
        }

        private static Byte[] Transform(String Key, Byte[] input, bool encode)
        {
            DESCryptoServiceProvider des = new DESCryptoServiceProvider();
            des.Mode = CipherMode.ECB;
            des.Padding = PaddingMode.PKCS7;
            // Key needs at least 8 chars or Substring throws, and those chars must encode to
            // exactly 8 UTF-8 bytes, since DES rejects any other key size.
            des.Key = Encoding.UTF8.GetBytes(Key.Substring(0, 8));
            ICryptoTransform t = encode ? des.CreateEncryptor() : des.CreateDecryptor();
            return t.TransformFinalBlock(input, 0, input.Length);
        }
    }
}
