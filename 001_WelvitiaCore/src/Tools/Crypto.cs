using System;
using System.Security.Cryptography;
using System.Text;

namespace Welvitia.Core.Tools
{
    public class Crypto
    {
        public string Encrypt(string key, string text)
        {
            // Step 1. We hash the passphrase using MD5
            // We use the MD5 hash generator as the result is a 128 bit byte array
            // which is a valid length for the TripleDES encoder we use below

            byte[] keyArray = Encoding.UTF8.GetBytes(text);
            MD5CryptoServiceProvider hashProvider = new MD5CryptoServiceProvider();
            byte[] tdesKey = hashProvider.ComputeHash(Encoding.UTF8.GetBytes(key));
            hashProvider.Clear();

            // Step 2. Set the arguments to be used the encoder
            // such as the blocking behaviour (ECB), etc
            TripleDESCryptoServiceProvider tdesAlg = new TripleDESCryptoServiceProvider();
            tdesAlg.Key = tdesKey;
            tdesAlg.Mode = CipherMode.ECB;
            tdesAlg.Padding = PaddingMode.PKCS7;

            // Step 3. Setup the actual encoder
            ICryptoTransform cTransform = tdesAlg.CreateEncryptor();

            // Step 4. Perform the actual Encode process
            byte[] resultArray = cTransform.TransformFinalBlock(keyArray, 0, keyArray.Length);
            tdesAlg.Clear();

            // Step 5. Return the encoded data
            return System.Convert.ToBase64String(resultArray, 0, resultArray.Length);
        }
        public string Decrypt(string key, string text)
        {
            // Step 1. We hash the passphrase using MD5
            // We use the MD5 hash generator as the result is a 128 bit byte array
            // which is a valid length for the TripleDES encoder we use below
            byte[] keyArray = System.Convert.FromBase64String(text);
            MD5CryptoServiceProvider hashProvider = new MD5CryptoServiceProvider();
            byte[] tdesKey = hashProvider.ComputeHash(Encoding.UTF8.GetBytes(key));
            hashProvider.Clear();

            // Step 2. Set the arguments to be used the encoder
            // such as the blocking behaviour (ECB), etc
            TripleDESCryptoServiceProvider tdesAlg = new TripleDESCryptoServiceProvider();
            tdesAlg.Key = tdesKey;
            tdesAlg.Mode = CipherMode.ECB;
            tdesAlg.Padding = PaddingMode.PKCS7;

            // Step 3. Setup the actual decoder
            ICryptoTransform cTransform = tdesAlg.CreateDecryptor();

            // Step 4. Perform the actual decode process
            byte[] resultArray = cTransform.TransformFinalBlock(keyArray, 0, keyArray.Length);
            tdesAlg.Clear();

            // Step 5. Return the decoded data
            return Encoding.UTF8.GetString(resultArray);

        }
    }
}
