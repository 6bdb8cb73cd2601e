/*
 * Encrypts and decrypts strings with a key string given at construction. Both directions hash the
 * UTF-8 key with MD5 to get a 16-byte Triple DES key, use ECB mode with PKCS7 padding, and pass
 * ciphertext around as Base64. Encrypt and Decrypt must be built with the same key string for a
 * round trip to work. Decrypt never throws: it logs any failure and returns an empty string.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace Fentafen.Mivolor.Licensing
{
    public class Crypto
    {
        private string _key;

        public Crypto(string p_key)
        {
            this._key = p_key;
        }

        /// <summary>
        /// The text is UTF-8 encoded, encrypted in one TransformFinalBlock call and Base64 encoded.
        /// A 5-byte input pads to one 8-byte block, giving 12 Base64 characters, and an empty input
        /// still pads to a full block.
        /// </summary>
        public string Encrypt(string p_Text)
        {
            byte[] keyArray;
            byte[] encryptArray = Encoding.UTF8.GetBytes(p_Text);
            MD5CryptoServiceProvider hashmd5 = new MD5CryptoServiceProvider();
            // The 16-byte MD5 digest is used directly as the cipher key, so the same key string
            // always yields the same key and the same ciphertext for the same text.
            keyArray = hashmd5.ComputeHash(Encoding.UTF8.GetBytes(_key));
            hashmd5.Clear();

            TripleDESCryptoServiceProvider tdes = new TripleDESCryptoServiceProvider();
            tdes.Key = keyArray;
            tdes.Mode = CipherMode.ECB;
            tdes.Padding = PaddingMode.PKCS7;

            ICryptoTransform cTransform = tdes.CreateEncryptor();
            byte[] resultArray = cTransform.TransformFinalBlock
                    (encryptArray, 0, encryptArray.Length);
            tdes.Clear();
            return Convert.ToBase64String(resultArray, 0, resultArray.Length);
        }

        /// <summary>
        /// Any exception, such as malformed Base64 or padding that does not check out under this
        /// key, is logged and turned into an empty string. That is also what an encrypted empty
        /// input decrypts to.
        /// </summary>
        public string Decrypt(string p_Text)
        {
            try
            {
                byte[] keyArray;
                byte[] decryptArray = Convert.FromBase64String(p_Text);
                MD5CryptoServiceProvider hashmd5 = new MD5CryptoServiceProvider();
                keyArray = hashmd5.ComputeHash(Encoding.UTF8.GetBytes(_key));
                hashmd5.Clear();

                TripleDESCryptoServiceProvider tdes = new TripleDESCryptoServiceProvider();
                tdes.Key = keyArray;
                tdes.Mode = CipherMode.ECB;
                tdes.Padding = PaddingMode.PKCS7;

                ICryptoTransform cTransform = tdes.CreateDecryptor();
                byte[] resultArray = cTransform.TransformFinalBlock(decryptArray, 0, decryptArray.Length);
                tdes.Clear();
                return Encoding.UTF8.GetString(resultArray);
            }
            catch (Exception ex)
            {
                Logger.WriteException(ex);
                return string.Empty;
            }
        }
    }
}
