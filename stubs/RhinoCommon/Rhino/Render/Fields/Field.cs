// Stand-in for one named value of a render content.
using System;

namespace Rhino.Render.Fields
{
  public class Field
  {
    internal Field(string name, string prompt, object value) { Name = name; Prompt = prompt; Value = value; }

    public string Name { get; }
    public string Prompt { get; }
    public bool IsHiddenInAutoUI { get; set; }
    public object Tag { get; set; }
    internal object Value { get; set; }
    public object ValueAsObject() { return Value; }

    public T GetValue<T>() { return FieldDictionary.TryConvert(Value, out T v) ? v : default(T); }
    public bool TryGetValue<T>(out T value) { return FieldDictionary.TryConvert(Value, out value); }
    public void SetValue<T>(T value) { Value = value; }
  }
}
