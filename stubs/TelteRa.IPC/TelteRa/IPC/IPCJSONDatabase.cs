// Stand-in for the shared store kept as JSON in one file: each write gets a new version, and
// every copy that opens the same file sees it.
using System;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace TelteRa.IPC
{
  public class IPCJSONDatabase<T> : IPCDatabase<T> where T : class
  {
    readonly string _path;
    readonly int _maxSize;
    static readonly object s_lock = new object();

    public IPCJSONDatabase(string path, int maxSize)
    {
      _path = path;
      _maxSize = maxSize;
    }

    protected virtual string Encode(string json) => json;

    protected virtual string Decode(string text) => text;

    JObject Read()
    {
      lock (s_lock)
      {
        if (!File.Exists(_path)) return null;
        var text = File.ReadAllText(_path);
        return string.IsNullOrEmpty(text) ? null : JObject.Parse(Decode(text));
      }
    }

    public override T GetData(out Guid version)
    {
      var root = Read();
      version = root == null ? Guid.Empty : root.Value<string>("Version") is string v ? new Guid(v) : Guid.Empty;
      var data = root?["Data"];
      return data == null || data.Type == JTokenType.Null ? null : data.ToObject<T>();
    }

    public override Guid GetVersion()
    {
      GetData(out var version);
      return version;
    }

    public override void SetData(T data)
    {
      var root = new JObject { ["Version"] = Guid.NewGuid().ToString(), ["Data"] = data == null ? null : JToken.FromObject(data) };
      var text = Encode(root.ToString(Formatting.None));
      if (text.Length > _maxSize) throw new InvalidOperationException($"The data is larger than the store's {_maxSize} bytes.");
      lock (s_lock)
      {
        var tmp = _path + ".tmp";
        File.WriteAllText(tmp, text);
        if (File.Exists(_path)) File.Delete(_path);
        File.Move(tmp, _path);
      }
    }
  }
}
