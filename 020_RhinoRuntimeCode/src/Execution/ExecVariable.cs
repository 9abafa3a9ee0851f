/*
 * Wraps one runtime value for display in a debugger: an identity made of name and type text, a
 * cached text form, and a flag saying whether it can be expanded into child variables. Expand
 * reflects over the value and wraps each child in a new ExecVariable, sorted by name. Dictionaries
 * give one child per non-null key, other enumerables one per item by index, enums every value of
 * their type, and other objects their fields and non-indexer properties. DebuggerDisplay and
 * DebuggerBrowsable attributes rename, hide or collapse entries. Variable equality compares the
 * wrapped values, while ExecVariableIdentity compares name and type text.
 */
using Rhino.Runtime.Code.Languages;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Diagnostics;
using System.Linq;
using System.Reflection;

namespace Rhino.Runtime.Code.Execution
{
  public class ExecVariable : IEquatable<ExecVariable>
  {
    protected const BindingFlags STATIC_PUBLIC = BindingFlags.Static | BindingFlags.Public;
    protected const BindingFlags STATIC_PRIVATE = BindingFlags.Static | BindingFlags.NonPublic;
    protected const BindingFlags INSTANCE_PUBLIC = BindingFlags.Instance | BindingFlags.Public;
    protected const BindingFlags INSTANCE_PRIVATE = BindingFlags.Instance | BindingFlags.NonPublic;

    protected readonly object m_value;
    protected readonly string m_valueRepr;
    /// <summary>
    /// Null when the value is null; expansion reflects over this runtime type, not a declared type.
    /// </summary>
    protected readonly Type m_valueType;

    /// <summary>
    /// Reads DebuggerDisplayAttribute from the runtime type itself, not from inherited attributes,
    /// and succeeds only when its Name is non-empty.
    /// </summary>
    public static bool TryGetDebuggerDisplayName(object value, out string name)
    {
      name = null;
      if (value == null) { return false; }
      var vt = value.GetType();

      var dda = vt.GetCustomAttributes(typeof(DebuggerDisplayAttribute), false);
      if (dda != null && dda.Length > 0)
      {
        name = (dda[0] as DebuggerDisplayAttribute).Name;
        return !string.IsNullOrEmpty(name);
      }

      return false;
    }

    /// <summary>
    /// Looks for a DebuggerBrowsableAttribute declared on the value's runtime type. Without one,
    /// state stays Never and the result is false, so callers must check the return before using
    /// state.
    /// </summary>
    public static bool TryGetDebuggerBrowsable(object value, out DebuggerBrowsableState state)
    {
      state = DebuggerBrowsableState.Never;
      if (value == null) { return false; }
      var vt = value.GetType();

      var dba = vt.GetCustomAttributes(typeof(DebuggerBrowsableAttribute), false);
      if (dba != null && dba.Length > 0)
      {
        state = (dba[0] as DebuggerBrowsableAttribute).State;
        return true;
      }

      return false;
    }

    public ExecVariableIdentity Id { get; }
    public ExecVariableKind Kind { get; } = ExecVariableKind.FrameVariable;
    public ExecVariableAttribute Attributes { get; }

    public bool CanExpand { get; private set; } = false;

    #region constructors
    /// <summary>
    /// Protected constructors let subclasses supply the text form and expandability directly
    /// instead of computing them from the value.
    /// </summary>
    protected ExecVariable(string id, string typeId, object value, string valueRepr, ExecVariableKind kind = ExecVariableKind.FrameVariable, ExecVariableAttribute attribs = ExecVariableAttribute.Empty, bool canExpand = false) : this(new ExecVariableIdentity(id, typeId), value, valueRepr, kind, attribs, canExpand) { }
    protected ExecVariable(ExecVariableIdentity id, object value, string valueRepr, ExecVariableKind kind = ExecVariableKind.FrameVariable, ExecVariableAttribute attribs = ExecVariableAttribute.Empty, bool canExpand = false)
    {
      m_value = value;
      m_valueRepr = valueRepr;
      m_valueType = (m_value != null) ? m_value.GetType() : null;

      Id = id;
      Kind = kind;
      Attributes = attribs;

      CanExpand = canExpand;
    }
    /// <summary>
    /// Builds a child from an expanded member. This MemberInfo is the nested class below, which
    /// hides System.Reflection.MemberInfo inside ExecVariable.
    /// </summary>
    protected ExecVariable(MemberInfo memberInfo) : this(memberInfo.Name, memberInfo.Value, ExecVariableKind.FrameVariable, memberInfo.Attributes) { }
    public ExecVariable(string id, object value, ExecVariableKind kind = ExecVariableKind.FrameVariable, ExecVariableAttribute attribs = ExecVariableAttribute.Empty)
    {
      m_value = value;
      m_valueRepr = ParamValue.GetValueRepr(m_value);
      m_valueType = (m_value != null) ? m_value.GetType() : null;

      // A non-empty DebuggerDisplay name on the value's type replaces the given id.
      if (TryGetDebuggerDisplayName(m_value, out var name)) { id = name; }

      string typeRepr;
      // For a null value the text form stands in as the type text. ExecVariableIdentity throws if
      // either the id or this type text is empty.
      if (m_value != null)
      { typeRepr = ParamType.GetTypeRepr(m_value?.GetType(), true); }
      else
      { typeRepr = m_valueRepr; }

      Id = new ExecVariableIdentity(id, typeRepr);
      Kind = kind;
      Attributes = attribs;

      CanExpand = GetExpandable(m_value, m_valueType);
    }
    #endregion constructors

    #region value
    public string GetValueRepr() => m_valueRepr;
    /// <summary>
    /// Whether both show the same value text; a value changed in place (a list that grew) shows
    /// another text while it still equals itself.
    /// </summary>
    public bool EqualsValue(ExecVariable other) => other is not null && m_valueRepr == other.m_valueRepr;
    public bool TryGetValue(out object value)
    {
      value = null;
      if (m_value == null) { return false; }
      value = m_value;
      return true;
    }
    public bool TryGetValue<T>(out T value)
    {
      value = default(T);

      if (m_value == null) { return false; }
      // Checks against the runtime type, so an int value succeeds for T as object or int but not
      // for long, since no numeric conversion is tried.
      if (typeof(T).IsAssignableFrom(m_valueType))
      {
        value = (T)m_value;
        return true;
      }

      return false;
    }
    #endregion value

    #region expand
    public virtual IEnumerable<ExecVariable> Expand()
    {
      // Names are sorted as strings, so a twelve-item list shows [0], [1], [10], [11], [2] and so
      // on.
      MemberInfo[] members;
      // The members are gathered into an array inside the try because C# forbids yield return in a
      // try block that has a catch. As an iterator, none of this runs until enumeration starts,
      // and errors are logged and rethrown to whoever is enumerating.
      try
      { members = ExpandMembers().OrderBy(m => m.Name).ToArray(); }
      catch (Exception e)
      {
        RhinoCode.Logger.Error($"Error expanding members of \"{Id}\" | {e}");
        throw;
      }

      foreach (var m in members) { yield return new ExecVariable(m); }
    }

    protected IEnumerable<MemberInfo> ExpandMembers()
    {
      var value = m_value;

      // IDictionary is tested before IEnumerable because dictionaries are enumerable too and would
      // otherwise be listed as entries by index.
      switch (value)
      {
        case IDictionary d:
          foreach (var item in ExpandDictionary(d)) { yield return item; }
          break;
        case IEnumerable e:
          foreach (var item in ExpandEnumerable(e)) { yield return item; }
          break;
        case Enum a:
          foreach (var item in ExpandEnum(a)) { yield return item; }
          break;
        default:
          // Each group lists fields, then properties. OrderBy is stable, so this order only
          // decides among members that share a name.
          foreach (var item in ExpandMembers(STATIC_PRIVATE)) { yield return item; }
          foreach (var item in ExpandMembers(STATIC_PUBLIC)) { yield return item; }

          foreach (var item in ExpandMembers(INSTANCE_PRIVATE)) { yield return item; }
          foreach (var item in ExpandMembers(INSTANCE_PUBLIC)) { yield return item; }
          break;
      }
    }
    protected IEnumerable<MemberInfo> ExpandDictionary(IDictionary dictionary)
    {
      foreach (var key in dictionary.Keys)
      {
        // Null keys are skipped. A string key "a" becomes the name ["a"], and an int key 3 becomes
        // [3].
        if (key == null) { continue; }
        string id;
        if (typeof(string).IsAssignableFrom(key.GetType()))
        { id = $"[\"{key}\"]"; }
        else
        { id = $"[{key}]"; }
        yield return new MemberInfo(id, dictionary[key]);
      }
    }
    protected IEnumerable<MemberInfo> ExpandEnumerable(IEnumerable enumerable)
    {
      // Items are named [0], [1] and onward in enumeration order.
      var index = 0;
      foreach (var item in enumerable)
      {
        yield return new MemberInfo($"[{index}]", item);
        index++;
      }
    }
    protected IEnumerable<MemberInfo> ExpandEnum(Enum enumeration)
    {
      var index = 0;
      // Lists every named value of the enum's type, each named by its own text, not just the value
      // that is held.
      foreach (var item in Enum.GetValues(enumeration.GetType()))
      {
        yield return new MemberInfo($"{item.ToString()}", item);
        index++;
      }
    }
    protected IEnumerable<MemberInfo> ExpandMembers(BindingFlags flags)
    {
      foreach (var item in ExpandFields(flags))
      { yield return item; }
      foreach (var item in ExpandProperties(flags))
      { yield return item; }
    }
    protected IEnumerable<MemberInfo> ExpandFields(BindingFlags flags)
    {
      var attribs = ExecVariableAttribute.Empty;
      // The Static and Private markers come from the binding flags, so every member yielded by one
      // call shares them.
      if (flags.HasFlag(BindingFlags.Static)) { attribs |= ExecVariableAttribute.Static; }
      if (flags.HasFlag(BindingFlags.NonPublic)) { attribs |= ExecVariableAttribute.Private; }

      var fields = m_valueType.GetFields(flags | BindingFlags.ExactBinding);
      foreach (var field in fields)
      {
        // A field marked DebuggerBrowsable Never is hidden; the attribute is read from the field
        // itself without inheritance.
        if (field.GetCustomAttribute<DebuggerBrowsableAttribute>(false)?.State == DebuggerBrowsableState.Never) { continue; }

        //hanldle get field error
        var success = true;
        object value = null;
        // yield return cannot sit in a try that has a catch, so the outcome is kept in success and
        // the field is yielded after the try. A failing read is logged and that field is left out.
        // Static fields are read the same way, since reflection ignores the instance for them.
        try
        { value = field.GetValue(m_value); }
        catch (Exception e)
        {
          success = false;
          RhinoCode.Logger.Error($"Error getting filed value \"{field.Name}\" | {e}");
        }
        if (success) { yield return new MemberInfo(field.Name, value, attribs); }
      }
    }
    protected IEnumerable<MemberInfo> ExpandProperties(BindingFlags flags)
    {
      var attribs = ExecVariableAttribute.Empty;
      if (flags.HasFlag(BindingFlags.Static)) { attribs |= ExecVariableAttribute.Static; }
      if (flags.HasFlag(BindingFlags.NonPublic)) { attribs |= ExecVariableAttribute.Private; }

      // Indexers are left out because reading them needs index arguments, and GetValue here passes
      // none.
      var properties = m_valueType.GetProperties(flags | BindingFlags.ExactBinding).Where(p => p.GetIndexParameters().Length == 0);
      foreach (var property in properties)
      {
        if (property.GetCustomAttribute<DebuggerBrowsableAttribute>(false)?.State == DebuggerBrowsableState.Never) { continue; }

        //hanldle get property value error
        var success = true;
        object value = null;
        // Same rules as for fields: DebuggerBrowsable Never hides the property, and a throwing
        // getter is logged and the property omitted.
        try
        { value = property.GetValue(m_value); }
        catch (Exception e)
        {
          success = false;
          RhinoCode.Logger.Error($"Error getting property value \"{property.Name}\" | {e}");
        }
        if (success) { yield return new MemberInfo(property.Name, value, attribs); }
      }
    }
    /// <summary>
    /// Clears CanExpand. The setter is private and only the constructors otherwise assign it, so
    /// the flag stays false afterwards.
    /// </summary>
    protected void OnExpandError()
    {
      CanExpand = false;
    }
    #endregion expand

    #region static helpers
    /// <summary>
    /// Decides in order: null or an exact listed non-expandable type gives false, and an enum gives
    /// false. A collection is expandable only when it has items, any other enumerable always is,
    /// and any other object is when its type has a public instance or static field or property. For
    /// example, an empty List&lt;int&gt; gives false and a two-entry Dictionary gives true. A
    /// DebuggerBrowsable Collapsed state on the type then turns true into false.
    /// </summary>
    protected static bool GetExpandable(object v, Type vt)
    {
      bool expandable;
      if (v == null || vt == null)
      { expandable = false; }
      else if (s_nonExpandables.Contains(vt))
      { expandable = false; }
      else if (v is Enum)
      { expandable = false; }
      else if (v is ICollection c)
      { expandable = c.Count > 0; }
      else if (v is IEnumerable)
      { expandable = true; }
      else
      { expandable = vt.GetFields().Any() || vt.GetProperties().Any(); }

      if (TryGetDebuggerBrowsable(v, out var state))
      {
        expandable &= (state != DebuggerBrowsableState.Collapsed);
      }

      return expandable;
    }
    #endregion static helpers

    /// <summary>
    /// Matched by exact type through Contains, so a subclass of a listed type is not caught here.
    /// object is listed so that a bare new object() is not shown as expandable.
    /// </summary>
    protected static readonly Type[] s_nonExpandables = new Type[]
    {
      typeof(bool),
      typeof(byte), typeof(sbyte),
      typeof(decimal), typeof(double), typeof(float),
      typeof(int), typeof(uint), typeof(nint), typeof(nuint), typeof(long), typeof(ulong), typeof(short), typeof(ushort),
      typeof(char), typeof(Guid),
      typeof(object), typeof(string), typeof(ExecVariable),
      typeof(Random), typeof(void),
    };
    /// <summary>
    /// Name and value pair produced during expansion, before each one is wrapped in an
    /// ExecVariable.
    /// </summary>
    protected class MemberInfo
    {
      public string Name { get; }
      public object Value { get; }

      public ExecVariableAttribute Attributes { get; }

      public MemberInfo(string name, object value, ExecVariableAttribute attributes = ExecVariableAttribute.Empty)
      {
        Name = name;
        Value = value;
        Attributes = attributes;
      }
    }

    #region operators
    public static bool operator ==(ExecVariable left, ExecVariable right)
    {
      if (object.ReferenceEquals(left, null))
      { return object.ReferenceEquals(right, null) ? true : false; }

      return left.Equals(right);
    }

    public static bool operator !=(ExecVariable left, ExecVariable right) => !(left == right);

    /// <summary>
    /// Compares the wrapped values only, not the names. Two variables holding null are equal
    /// whatever their ids, and a null and a non-null are not. Otherwise the value's own Equals
    /// decides, so two int variables holding 5 are equal.
    /// </summary>
    public virtual bool Equals(ExecVariable other)
    {
      if (object.ReferenceEquals(other, null)) return false;

      var success = TryGetValue(out var v);
      var otherSuccess = other.TryGetValue(out var ov);

      if (!success || !otherSuccess) return success == otherSuccess;

      return v.Equals(ov);
    }

    public override bool Equals(object obj)
    {
      if (obj == null) { return false; }
      if (ReferenceEquals(this, obj)) { return true; }

      return Equals(obj as ExecVariable);
    }

    public override int GetHashCode()
    {
      // Hashes the wrapped value, in line with Equals; a null value hashes to 0.
      return m_value?.GetHashCode() ?? 0;
    }
    #endregion operators
  }

  /// <summary>
  /// Name and type text that label a variable. Both must be non-empty, and equality needs both to
  /// match.
  /// </summary>
  public class ExecVariableIdentity : IEquatable<ExecVariableIdentity>
  {
    public string Identifier { get; protected set; } = string.Empty;

    public string TypeIdentifier { get; protected set; } = string.Empty;

    public ExecVariableIdentity(string id, string typeId)
    {
      if (string.IsNullOrEmpty(id)) { throw new ArgumentNullException(nameof(id)); }
      if (string.IsNullOrEmpty(typeId)) { throw new ArgumentNullException(nameof(typeId)); }

      Identifier = id;
      TypeIdentifier = typeId;
    }

    #region operators
    public static bool operator ==(ExecVariableIdentity left, ExecVariableIdentity right)
    {
      if (object.ReferenceEquals(left, null))
        return object.ReferenceEquals(right, null) ? true : false;

      return left.Equals(right);
    }

    public static bool operator !=(ExecVariableIdentity left, ExecVariableIdentity right) => !(left == right);

    public virtual bool Equals(ExecVariableIdentity other)
    {
      if (object.ReferenceEquals(other, null)) return false;

      return Identifier == other.Identifier
          && TypeIdentifier == other.TypeIdentifier;
    }

    public override bool Equals(object obj)
    {
      if (obj == null) return false;
      if (ReferenceEquals(this, obj)) return true;

      return Equals(obj as ExecVariableIdentity);
    }

    public override int GetHashCode()
    {
      // Only Identifier is hashed. This stays consistent with Equals because equal identities
      // always share the same Identifier.
      return Identifier.GetHashCode();
    }
    #endregion operators
  }
}
