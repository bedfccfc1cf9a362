/*
 * Encrypts and decrypts ASCII strings with Rijndael using a 256-bit block, CBC mode and zero
 * padding, with ciphertext exchanged as Base64. Both methods use the key string's ASCII bytes
 * directly as the key. Encrypt builds its IV from RandomPassword.Generate(32) and returns
 * Base64(IV) immediately followed by Base64(ciphertext). Decrypt takes the IV as a separate byte
 * array, so the caller must split that string and decode the IV part first.
 */
using System;
using System.Linq;
using System.Text;
using System.Security.Cryptography;
using System.IO;

public static class Crypto
{
    public static string Decrypt(string key, byte[] iv, string encrypted)
    {
        using (RijndaelManaged myRijndael = new RijndaelManaged())
        {
            myRijndael.Padding = PaddingMode.Zeros;
            myRijndael.Mode = CipherMode.CBC;
            myRijndael.KeySize = 256;
            myRijndael.BlockSize = 256;

            // Each key character becomes one key byte, so a 32-character key supplies the 32 bytes
            // of a 256-bit key.
            byte[] langkey = Encoding.ASCII.GetBytes(key);
            byte[] buffer = Convert.FromBase64String(encrypted);

            ICryptoTransform decryptor = myRijndael.CreateDecryptor(langkey, iv);
            // Zero padding never makes plaintext longer than its ciphertext, so this buffer always
            // fits. For example, 40 bytes of text encrypt to 64 bytes.
            byte[] fromEncrypt = new byte[buffer.Length];

            MemoryStream msDecrypt = new MemoryStream(buffer);
            CryptoStream csDecrypt = new CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read);
            int read, total = 0;
            while ((read = csDecrypt.Read(fromEncrypt, total, fromEncrypt.Length - total)) > 0)
                total += read;

            // Zero padding leaves NULs after the text.
            return Encoding.ASCII.GetString(fromEncrypt, 0, total).TrimEnd('\0');
        }
    }
    public static string Encrypt(string key, string data)
    {
        using (RijndaelManaged myRijndael = new RijndaelManaged())
        {
            myRijndael.Padding = PaddingMode.Zeros;
            myRijndael.Mode = CipherMode.CBC;
            myRijndael.KeySize = 256;
            myRijndael.BlockSize = 256;

            byte[] langkey = Encoding.ASCII.GetBytes(key);
            byte[] encrypted = Encoding.ASCII.GetBytes(data);
            byte[] iv = Encoding.ASCII.GetBytes(RandomPassword.Generate(32));

            ICryptoTransform encryptor = myRijndael.CreateEncryptor(langkey, iv);
            MemoryStream msEncrypt = new MemoryStream();
            CryptoStream csEncrypt = new CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write);
            csEncrypt.Write(encrypted, 0, encrypted.Length);
            csEncrypt.FlushFinalBlock();
            csEncrypt.Close();

            // With a 32-byte IV, the first 44 characters are the Base64 IV and the ciphertext's
            // Base64 starts right after them.
            return Convert.ToBase64String(iv) + Convert.ToBase64String(msEncrypt.ToArray());
        }
    }
}
