// Stand-in for the named values of a render content, with conversions between number and colour types.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using Rhino.Display;

namespace Rhino.Render.Fields
{
  public class FieldDictionary : IEnumerable<Field>
  {
    readonly List<Field> m_fields = new List<Field>();
    internal RenderContent Owner { get; set; }

    internal FieldDictionary() { }

    public int Count => m_fields.Count;
    public bool ContainsField(string fieldName) { return GetField(fieldName) != null; }
    public Field GetField(string fieldName) { return m_fields.FirstOrDefault(f => string.Equals(f.Name, fieldName, StringComparison.Ordinal)); }
    public bool RemoveField(string fieldName) { return m_fields.RemoveAll(f => string.Equals(f.Name, fieldName, StringComparison.Ordinal)) > 0; }

    Field AddField(string key, object value, string prompt)
    {
      if (string.IsNullOrEmpty(key) || ContainsField(key)) return null;
      var f = Create(key, prompt, value);
      m_fields.Add(f);
      return f;
    }
    /// <summary>A field of the class for the value's type.</summary>
    static Field Create(string key, string prompt, object value)
    {
      switch (value)
      {
        case bool v: return new BoolField(key, prompt, v);
        case int v: return new IntField(key, prompt, v);
        case float v: return new FloatField(key, prompt, v);
        case double v: return new DoubleField(key, prompt, v);
        case string v: return new StringField(key, prompt, v);
        case Guid v: return new GuidField(key, prompt, v);
        case Color4f v: return new Color4fField(key, prompt, v);
        case Geometry.Vector2d v: return new Vector2dField(key, prompt, v);
        case Geometry.Vector3d v: return new Vector3dField(key, prompt, v);
        case Geometry.Point2d v: return new Point2dField(key, prompt, v);
        case Geometry.Point3d v: return new Point3dField(key, prompt, v);
        case Geometry.Point4d v: return new Point4dField(key, prompt, v);
        case Geometry.Transform v: return new TransformField(key, prompt, v);
        case DateTime v: return new DateTimeField(key, prompt, v);
        case byte[] v: return new ByteArrayField(key, prompt, v);
        default: return new Field(key, prompt, value);
      }
    }
    /// <summary>
    /// Each Add overload here returns the base Field, whereas RhinoCommon returns the typed field,
    /// such as a BoolField for a bool.
    /// </summary>
    public Field Add(string key, bool value) { return AddField(key, value, key); }
    public Field Add(string key, int value) { return AddField(key, value, key); }
    public Field Add(string key, float value) { return AddField(key, value, key); }
    public Field Add(string key, double value) { return AddField(key, value, key); }
    public Field Add(string key, string value) { return AddField(key, value, key); }
    public Field Add(string key, Guid value) { return AddField(key, value, key); }
    public Field Add(string key, Color value) { return AddField(key, new Color4f(value), key); }
    public Field Add(string key, Color4f value) { return AddField(key, value, key); }
    public Field Add(string key, Geometry.Vector2d value) { return AddField(key, value, key); }
    public Field Add(string key, Geometry.Vector3d value) { return AddField(key, value, key); }
    public Field Add(string key, Geometry.Point2d value) { return AddField(key, value, key); }
    public Field Add(string key, Geometry.Point3d value) { return AddField(key, value, key); }
    public Field Add(string key, Geometry.Transform value) { return AddField(key, value, key); }
    public Field Add(string key, DateTime value) { return AddField(key, value, key); }
    public Field Add(string key, byte[] value) { return AddField(key, value, key); }

    /// <summary>Sets the value of the named field, adding the field when it is missing; a number set on a
    /// field of another number type is converted to the field's type.</summary>
    void SetField(string key, object value, RenderContent.ChangeContexts cc)
    {
      var f = GetField(key);
      if (f == null) { AddField(key, value, key); }
      else f.Value = f.Value is IConvertible && value is IConvertible && !(f.Value is string) && !(value is string) && f.Value.GetType() != value.GetType()
        ? Convert.ChangeType(value, f.Value.GetType(), CultureInfo.InvariantCulture) : value;
      Owner?.OnFieldChanged(cc);
    }
    public void Set(string key, bool value) { SetField(key, value, RenderContent.ChangeContexts.Program); }
    public void Set(string key, bool value, RenderContent.ChangeContexts changeContext) { SetField(key, value, changeContext); }
    public void Set(string key, int value) { SetField(key, value, RenderContent.ChangeContexts.Program); }
    public void Set(string key, int value, RenderContent.ChangeContexts changeContext) { SetField(key, value, changeContext); }
    public void Set(string key, float value) { SetField(key, value, RenderContent.ChangeContexts.Program); }
    public void Set(string key, double value) { SetField(key, value, RenderContent.ChangeContexts.Program); }
    public void Set(string key, double value, RenderContent.ChangeContexts changeContext) { SetField(key, value, changeContext); }
    public void Set(string key, string value) { SetField(key, value, RenderContent.ChangeContexts.Program); }
    public void Set(string key, string value, RenderContent.ChangeContexts changeContext) { SetField(key, value, changeContext); }
    public void Set(string key, Guid value) { SetField(key, value, RenderContent.ChangeContexts.Program); }
    public void Set(string key, Guid value, RenderContent.ChangeContexts changeContext) { SetField(key, value, changeContext); }
    public void Set(string key, Color value) { SetField(key, new Color4f(value), RenderContent.ChangeContexts.Program); }
    public void Set(string key, Color value, RenderContent.ChangeContexts changeContext) { SetField(key, new Color4f(value), changeContext); }
    public void Set(string key, Color4f value) { SetField(key, value, RenderContent.ChangeContexts.Program); }
    public void Set(string key, Color4f value, RenderContent.ChangeContexts changeContext) { SetField(key, value, changeContext); }
    public void Set(string key, Geometry.Vector2d value) { SetField(key, value, RenderContent.ChangeContexts.Program); }
    public void Set(string key, Geometry.Vector2d value, RenderContent.ChangeContexts changeContext) { SetField(key, value, changeContext); }
    public void Set(string key, Geometry.Vector3d value) { SetField(key, value, RenderContent.ChangeContexts.Program); }
    public void Set(string key, Geometry.Vector3d value, RenderContent.ChangeContexts changeContext) { SetField(key, value, changeContext); }
    public void Set(string key, Geometry.Point3d value) { SetField(key, value, RenderContent.ChangeContexts.Program); }
    public void Set(string key, Geometry.Transform value) { SetField(key, value, RenderContent.ChangeContexts.Program); }
    public void Set(string key, DateTime value) { SetField(key, value, RenderContent.ChangeContexts.Program); }
    public void Set(string key, byte[] value) { SetField(key, value, RenderContent.ChangeContexts.Program); }

    internal void SetFromXml(string key, object value) { var f = GetField(key); if (f == null) AddField(key, value, key); else f.Value = value; }

    public bool TryGetValue<T>(string key, out T value)
    {
      var f = GetField(key);
      if (f == null) { value = default(T); return false; }
      return TryConvert(f.Value, out value);
    }

    /// <summary>Converts between the stored value kinds: numbers, booleans, colours and strings.</summary>
    internal static bool TryConvert<T>(object source, out T value)
    {
      value = default(T);
      if (source is T t) { value = t; return true; }
      if (source == null) return false;
      var target = typeof(T);
      object result = null;
      try
      {
        if (target == typeof(Color4f))
        {
          if (source is Color c) result = new Color4f(c);
          else if (source is ColorRGBA rgba) result = (Color4f)rgba;
        }
        else if (target == typeof(Color))
        {
          if (source is Color4f c4) result = c4.AsSystemColor();
        }
        else if (target == typeof(ColorRGBA))
        {
          if (source is Color4f c4) result = (ColorRGBA)c4;
          else if (source is Color c) result = new ColorRGBA(c);
        }
        else if (target == typeof(string)) result = Convert.ToString(source, CultureInfo.InvariantCulture);
        else if (target == typeof(double) || target == typeof(float) || target == typeof(int) || target == typeof(bool))
        {
          if (source is IConvertible) result = Convert.ChangeType(source, target, CultureInfo.InvariantCulture);
        }
      }
      catch (FormatException) { return false; }
      catch (InvalidCastException) { return false; }
      if (result == null) return false;
      value = (T)result;
      return true;
    }

    internal void CopyFrom(FieldDictionary other)
    {
      m_fields.Clear();
      foreach (var f in other.m_fields) { var c = Create(f.Name, f.Prompt, f.Value); c.IsHiddenInAutoUI = f.IsHiddenInAutoUI; c.Tag = f.Tag; m_fields.Add(c); }
    }

    public IEnumerator<Field> GetEnumerator() { return m_fields.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
