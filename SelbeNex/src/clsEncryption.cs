/*
 * Encrypts strings with DES: Encrypt turns UTF-8 text into Base64 ciphertext, and Decrypt reverses
 * it. Both use the same static key and IV. Each call first forces the shared key to exactly 8
 * characters, then pushes the input through a CryptoStream that writes into a MemoryStream. Both
 * methods normalize the same field in the same way, so text encrypted by one decrypts with the
 * other.
 */
using System;
using System.Text;
using System.Security.Cryptography;
using System.IO;

namespace SelbeNex
{
    public class clsEncryption
    {
        private static byte[] iv = ASCIIEncoding.ASCII.GetBytes("IV_PLACE");
        /// <summary>
        /// Both methods share this value. The first call that finds a length other than 8 rewrites
        /// it in place, and after that it stays at 8 characters.
        /// </summary>
        private static string key = "KEY_PLACEHOLDER";

        private string testData()
        {
            return "YES";
        }
        public static string Encrypt(string data)
        {
            return EncryptData(data);
        }
        private static string EncryptData(string data)
        {
            Int32 intLen;

            // A longer key keeps its first 8 characters, so "abcdefghij" becomes "abcdefgh". A
            // shorter key gets digits appended from 0 upward, one per missing character, so
            // "abcde" becomes "abcde012".
            if (key.Length > 8)
            {
                key = key.Substring(0, 8);
            }
            else
            {
                if (key.Length < 8)
                {
                    intLen = key.Length;
                    for (Int32 x = 0; x < (8 - intLen); x++)
                    {
                        key += x.ToString();
                    }
                }
            }

            MemoryStream memStream = new MemoryStream();
            memStream.Position = 0;
            DESCryptoServiceProvider des = new DESCryptoServiceProvider();
            // Each character becomes one ASCII byte, which gives the 8-byte key that DES needs. A
            // non-ASCII character turns into '?'.
            des.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(key);
            des.IV = iv;
            ICryptoTransform encryptor = des.CreateEncryptor();

            CryptoStream cs = new CryptoStream(memStream, encryptor, CryptoStreamMode.Write);

            byte[] bytarrInput = Encoding.UTF8.GetBytes(data);


            cs.Write(bytarrInput, 0, bytarrInput.Length);

            // Writes the padded last block; without this call that block would be missing. With
            // the default PKCS7 padding, 5 input bytes give 8 output bytes (12 Base64 characters),
            // and an empty string still gives one full 8-byte block.
            cs.FlushFinalBlock();
            cs.Close();

            // ToArray still works here even though Close has also closed the memory stream through
            // the CryptoStream.
            return Convert.ToBase64String(memStream.ToArray());
        }


        public static string Decrypt(string encodedData)
        {
            Int32 intLen;

            if (key.Length > 8)
            {
                key = key.Substring(0, 8);
            }
            else
            {
                if (key.Length < 8)
                {
                    intLen = key.Length;
                    for (Int32 x = 0; x < (8 - intLen); x++)
                    {
                        key += x.ToString();
                    }
                }
            }

            MemoryStream memStream = new MemoryStream();
            memStream.Position = 0;
            DESCryptoServiceProvider des = new DESCryptoServiceProvider();

            des.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(key);
            des.IV = iv;

            ICryptoTransform decryptor = des.CreateDecryptor();
            CryptoStream cs = new CryptoStream(memStream, decryptor, CryptoStreamMode.Write);

            // Throws FormatException if the input is not valid Base64.
            byte[] encryptedData = Convert.FromBase64String(encodedData);

            cs.Write(encryptedData, 0, encryptedData.Length);

            // Removes the padding. Ciphertext that was cut short, or made with another key or IV,
            // usually fails here with a CryptographicException.
            cs.FlushFinalBlock();
            cs.Close();

            return Encoding.UTF8.GetString(memStream.ToArray());

        }

    }
}
