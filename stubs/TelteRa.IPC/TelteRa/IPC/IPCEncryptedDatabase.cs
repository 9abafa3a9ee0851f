// Stand-in for the encrypted shared store: the JSON store with its file encrypted (AES, with a
// key derived from the key the caller gives).
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace TelteRa.IPC
{
  public class IPCEncryptedDatabase<T> : IPCJSONDatabase<T> where T : class
  {
    readonly byte[] _key;

    public IPCEncryptedDatabase(string path, int maxSize, string key) : base(path, maxSize)
    {
      using (var sha = SHA256.Create()) _key = sha.ComputeHash(Encoding.UTF8.GetBytes(key ?? ""));
    }

    protected override string Encode(string json)
    {
      using (var aes = Aes.Create())
      {
        aes.Key = _key;
        aes.GenerateIV();
        using (var encryptor = aes.CreateEncryptor())
        {
          var plain = Encoding.UTF8.GetBytes(json);
          var cipher = encryptor.TransformFinalBlock(plain, 0, plain.Length);
          var all = new byte[aes.IV.Length + cipher.Length];
          aes.IV.CopyTo(all, 0);
          cipher.CopyTo(all, aes.IV.Length);
          return Convert.ToBase64String(all);
        }
      }
    }

    protected override string Decode(string text)
    {
      var all = Convert.FromBase64String(text);
      using (var aes = Aes.Create())
      {
        aes.Key = _key;
        var iv = new byte[aes.BlockSize / 8];
        Array.Copy(all, iv, iv.Length);
        aes.IV = iv;
        using (var decryptor = aes.CreateDecryptor())
          return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(all, iv.Length, all.Length - iv.Length));
      }
    }
  }
}
