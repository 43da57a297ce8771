using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace Ralvavan.Security.Client
{
    /// <summary>
    /// Decrypts the launch commands that the server's pages pass to the notebook:
    /// AES (CBC, PKCS7) with the key below; the first 16 bytes of the message are the IV,
    /// the rest is the UTF-8 text "path|arguments|id" encrypted.
    /// </summary>
    public class Encryption
    {
        internal static readonly byte[] Key = Encoding.ASCII.GetBytes("RALVAVAN.OpenObject.Key.2008.256");

        public static string Decrypt(byte[] message)
        {
            using (Aes aes = Aes.Create())
            {
                aes.Key = Key;
                byte[] iv = new byte[16];
                Array.Copy(message, iv, 16);
                aes.IV = iv;
                using (ICryptoTransform decryptor = aes.CreateDecryptor())
                {
                    byte[] plain = decryptor.TransformFinalBlock(message, 16, message.Length - 16);
                    return Encoding.UTF8.GetString(plain);
                }
            }
        }
    }
}
