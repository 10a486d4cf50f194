/*
 * Encrypts and decrypts strings with DES, using a key and IV built from fixed strings in each
 * method. Encrypt turns the text into bytes with the system default encoding, encrypts them and
 * returns Base64. Decrypt reverses these steps, so only Base64 text made by Encrypt with the same
 * key and IV decodes back. NoUpdateRoster runs Decrypt on the configured connection string.
 */
using System;
using System.Data;
using System.Text;
using System.Security.Cryptography;
using System.IO;

namespace Eng_Score_Converge
{
    class Crypt
    {
        /// <summary>
        /// 加密字符
        /// </summary>
       public string Encrypt(string strInput)
       {
         // ASCIIEncoding.Default is the inherited static Encoding.Default, so these bytes match
         // the ones built in Decrypt. DES needs exactly 8 bytes for both key and IV, or
         // CreateEncryptor throws.
         byte[] byKey=System.Text.ASCIIEncoding.Default.GetBytes("KEY_HERE");
         byte[] byIV=System.Text.ASCIIEncoding.Default.GetBytes("IV__HERE");

         byte[] byEnc;
         byEnc=System.Text.Encoding.Default.GetBytes(strInput);
         MemoryStream ms=new MemoryStream();
         DESCryptoServiceProvider cryptoProvider=new DESCryptoServiceProvider();
         CryptoStream cst=new CryptoStream(ms,cryptoProvider.CreateEncryptor(byKey,byIV),CryptoStreamMode.Write);
         cst.Write(byEnc,0,byEnc.Length);
         // FlushFinalBlock pads and writes the last partial block into ms. Without it the output
         // would be cut short and could not be decrypted.
         cst.FlushFinalBlock();
         return Convert.ToBase64String(ms.ToArray());
       }
       /// <summary>
       /// 解密字符
       /// </summary>

       public string Decrypt(string strInput)
       {
         byte[] byKey=System.Text.Encoding.Default.GetBytes("KEY_HERE");
         byte[] byIV=System.Text.Encoding.Default.GetBytes("IV__HERE");
         byte[] byEnc;
         // Input that is not Base64 throws FormatException here.
         byEnc=Convert.FromBase64String(strInput);
         MemoryStream ms=new MemoryStream();
         DESCryptoServiceProvider cryptoProvider=new DESCryptoServiceProvider();
         CryptoStream cst=new CryptoStream(ms,cryptoProvider.CreateDecryptor(byKey,byIV),CryptoStreamMode.Write);
         cst.Write(byEnc,0,byEnc.Length);
         // A wrong key, a wrong IV or damaged data usually fails the padding check here with a
         // CryptographicException.
         cst.FlushFinalBlock();
         return System.Text.Encoding.Default.GetString(ms.ToArray());
       }
    }
}
