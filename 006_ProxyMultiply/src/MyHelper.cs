/*
 * Turns a string into a "?name=value" query fragment whose value is Rijndael ciphertext in Base64,
 * and turns that Base64 back into text. It uses UTF-16 and the Rijndael defaults (128-bit block,
 * CBC, PKCS7). The 32-byte key and 16-byte iv are derived once by PBKDF2 from one constant, used
 * as both password and salt, so every call shares them.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

public static class MyHelper
{
    private const string ENCRYPTION_KEY = "ENCRYPTION_KEY_PLACEHOLDER";
    private const string QUERY_PARTS_DELIMITOR = "&";
    private const string QUERY_PARAMS_DELIMITOR = "=";

    private static readonly byte[] SALT = Encoding.ASCII.GetBytes(ENCRYPTION_KEY);

    private static readonly byte[] key;
    private static readonly byte[] iv;
    private static readonly Rfc2898DeriveBytes keyGenerator = new Rfc2898DeriveBytes(ENCRYPTION_KEY, SALT);

    /// <summary>
    /// Field initializers run before this body, so keyGenerator already exists. Consecutive
    /// GetBytes calls continue one output stream, so the key is bytes 0–31 and the iv is bytes
    /// 32–47; swapping the two calls would change both values.
    /// </summary>
    static MyHelper() // Static constructor to construct key and iv
    {
        key = keyGenerator.GetBytes(32);
        iv = keyGenerator.GetBytes(16);
    }

    public static string Encrypt(string inputText, string queryStringParam)
    {
        RijndaelManaged rijndaelManaged = new RijndaelManaged()
        {
            Key = key,
            IV = iv
        };

        // UTF-16 doubles the size: "abc" becomes 6 bytes, PKCS7 pads it to one 16-byte block, and
        // that gives 24 Base64 characters.
        byte[] plainText = Encoding.Unicode.GetBytes(inputText);

        using (ICryptoTransform encryptor = rijndaelManaged.CreateEncryptor())
        {
            using (MemoryStream memoryStream = new MemoryStream())
            {
                using (CryptoStream cryptoStream = new CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write))
                {
                    cryptoStream.Write(plainText, 0, plainText.Length);
                    cryptoStream.FlushFinalBlock();
                    return "?" + queryStringParam + "=" + Convert.ToBase64String(memoryStream.ToArray());
                }
            }
        }
    }

    /// <summary>
    /// Expects only the Base64 text, without the "?name=" prefix that Encrypt adds.
    /// </summary>
    public static string Decrypt(string inputText)
    {
        RijndaelManaged rijndaelManaged = new RijndaelManaged();
        byte[] encryptedData = Convert.FromBase64String(inputText);

        using (ICryptoTransform decryptor = rijndaelManaged.CreateDecryptor(key, iv))
        {
            using (MemoryStream memoryStream = new MemoryStream(encryptedData))
            {
                using (CryptoStream cryptoStream = new CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read))
                {
                    byte[] decrypted = new byte[encryptedData.Length];
                    int decryptedCount = cryptoStream.Read(decrypted, 0, decrypted.Length);
                    return Encoding.Unicode.GetString(decrypted, 0, decryptedCount);
                }
            }
        }
    }
}
