/*
 * Wraps a value produced by code execution as one of four kinds (OK, None, Missing, Errored), with
 * a display type name and a one-line value string, and lazily breaks it into child slots by
 * reflection. Expand lists dictionary keys, sequence indices, enum values or fields and
 * properties, in four groups from static private to instance public. Eval walks an ExecExpression
 * one token at a time: it resolves the first token to a slot, caches it under its full path, then
 * evaluates the remaining tokens on that slot. Expand and Eval share the m_slots cache. Subclasses
 * hook in through TryCreateSlot, IsExpandable and the TryEval* methods.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;
using System.Reflection;

using Microsoft.CodeAnalysis.CSharp;

namespace Rhino.Runtime.Code.Execution
{
  /// <summary>
  /// A value returned by code execution.
  /// </summary>
  public class ExecValue : IEquatable<ExecValue>
  {
    #region constants

    /// <summary>
    /// Binding flag sets for ExpandMembers; each is paired with the ExecSlotAccess constant of the
    /// same prefix below, which is recorded on the slots it produces.
    /// </summary>
    protected const BindingFlags STATIC_PUBLIC = BindingFlags.Static | BindingFlags.Public;
    protected const BindingFlags STATIC_PRIVATE = BindingFlags.Static | BindingFlags.NonPublic;
    protected const BindingFlags INSTANCE_PUBLIC = BindingFlags.Instance | BindingFlags.Public;
    protected const BindingFlags INSTANCE_PRIVATE = BindingFlags.Instance | BindingFlags.NonPublic;

    /// <summary>
    /// Public instance members map to Default; the other groups combine the Static and Private
    /// flags.
    /// </summary>
    protected const ExecSlotAccess STATIC_PUBLIC_ACCESS = ExecSlotAccess.Static;
    protected const ExecSlotAccess STATIC_PRIVATE_ACCESS = ExecSlotAccess.Static | ExecSlotAccess.Private;
    protected const ExecSlotAccess INSTANCE_PUBLIC_ACCESS = ExecSlotAccess.Default;
    protected const ExecSlotAccess INSTANCE_PRIVATE_ACCESS = ExecSlotAccess.Private;

    /// <summary>
    /// Placeholder strings: OBJT_REPR when no type name is known, NULL_REPR for null values,
    /// MISS_REPR for unresolved expressions, and an empty string for errored values.
    /// </summary>
    protected const string OBJT_REPR = "object";
    protected const string NULL_REPR = "<null>";
    protected const string MISS_REPR = "?";
    protected const string ERRD_REPR = "";

    /// <summary>
    /// IsExpandable compares against these types with ==, so only exact matches count; a type
    /// derived from Random, for example, is not excluded by this list.
    /// </summary>
    protected static readonly Type[] s_nonExpandables =
    [
      typeof(bool),
      typeof(byte),
      typeof(sbyte),
      typeof(decimal),
      typeof(double),
      typeof(float),
      typeof(int),
      typeof(uint),
      typeof(nint),
      typeof(nuint),
      typeof(long),
      typeof(ulong),
      typeof(short),
      typeof(ushort),
      typeof(char),
      typeof(Guid),
      typeof(object),
      typeof(string),
      typeof(ExecSlot),
      typeof(Random),
      typeof(void),
    ];

    /// <summary>
    /// m_exception is set only through the Errored factory that takes an exception, or copied from
    /// such a value. m_expanded and m_unrolledSeqs describe what the last successful Expand stored
    /// in m_slots.
    /// </summary>
    protected readonly Exception m_exception;
    protected readonly Type m_valueType;
    protected readonly object m_value;
    protected bool m_expanded;
    protected bool m_unrolledSeqs;

    #endregion

    #region static

    /// <summary>
    /// A non-empty DebuggerDisplay Name on the type wins over the ParamType representation.
    /// </summary>
    public static string GetTypeIdentifier(Type type, bool full = true)
    {
      if (TryGetDebuggerDisplayName(type, out var name))
        return name;

      return ParamType.GetTypeRepr(type, full);
    }

    public static bool TryGetDebuggerDisplayName(Type type, out string name)
    {
      name = null;
      if (type is null)
        return false;

      // With inherit false only attributes declared on the type itself are seen, and only the
      // first one is read.
      var attrs = type.GetCustomAttributes
      (typeof(DebuggerDisplayAttribute), false);

      if (attrs is not null && attrs.Length > 0)
      {
        name = (attrs[0] as DebuggerDisplayAttribute).Name;
        return !String.IsNullOrEmpty(name);
      }

      return false;
    }

    /// <summary>
    /// When this returns false, state is left at Never, so callers must check the return value
    /// before reading state.
    /// </summary>
    public static bool TryGetDebuggerBrowsable
    (Type type, out DebuggerBrowsableState state)
    {
      state = DebuggerBrowsableState.Never;
      if (type is null)
        return false;

      return TryGetDebuggerBrowsable
      (type.GetCustomAttributes(typeof(DebuggerBrowsableAttribute), false), out state);
    }

    /// <summary>
    /// Errored, Missing and None values all report "object" as their type and can't be expanded or
    /// unrolled.
    /// </summary>
    public static ExecValue Errored(ExecExpression expression, Exception exception) =>
      new ExecValue(ExecValueKind.Errored, expression, ERRD_REPR, exception);

    public static ExecValue Errored(ExecExpression expression) =>
      new ExecValue(ExecValueKind.Errored, expression, ERRD_REPR);

    public static ExecValue Missing(ExecExpression expression) =>
      new ExecValue(ExecValueKind.Missing, expression, MISS_REPR);

    public static ExecValue None(ExecExpression expression) =>
      new ExecValue(ExecValueKind.None, expression, NULL_REPR);

    #endregion

    #region properties

    public ExecValueKind Kind { get; }

    public ExecExpression Expression { get; }

    public string TypeIdentifier { get; }

    public string ValueString { get; }

    public bool CanExpand { get; }

    public bool CanUnroll { get; }

    /// <summary>
    /// True only after an Expand call that actually unrolled a sequence.
    /// </summary>
    public bool IsUnrolled => m_expanded && m_unrolledSeqs;

    /// <summary>
    /// Cache of child slots keyed by each slot's full path. Eval adds entries one at a time. Expand
    /// clears and refills the whole cache whenever the unroll mode changes.
    /// </summary>
    protected readonly IDictionary<ExecExpression, ExecSlot> m_slots
      = new Dictionary<ExecExpression, ExecSlot>();

    #endregion

    #region construction

    /// <summary>
    /// Base for the placeholder kinds: there is no value, and the type is object.
    /// </summary>
    private ExecValue(ExecValueKind kind, ExecExpression expression, string valueRepr)
    {
      Expression = expression;
      Kind = kind;
      TypeIdentifier = OBJT_REPR;
      ValueString = valueRepr;
      m_valueType = typeof(object);
      m_value = null;
      CanExpand = false;
      CanUnroll = false;
    }

    private ExecValue
    (ExecValueKind kind, ExecExpression expression, string valueRepr, Exception exception)
    : this(kind, expression, valueRepr)
    {
      m_exception = exception;
    }

    /// <summary>
    /// Lets subclasses supply their own type and value strings and decide expandability. Kind is
    /// None when value is null, and m_valueType is the runtime type, or object for null.
    /// </summary>
    protected ExecValue
    (ExecExpression expression, string valueTypeRepr, string valueRepr, object value, bool canExpand)
    {
      Kind = value is null ? ExecValueKind.None : ExecValueKind.OK;
      Expression = expression;
      m_valueType = value?.GetType() ?? typeof(object);
      m_value = value;

      TypeIdentifier = valueTypeRepr ?? OBJT_REPR;
      ValueString = GetFormattedValueString(valueRepr ?? NULL_REPR);
      CanExpand = canExpand;
      CanUnroll = CanExpand && m_value is IEnumerable;
    }

    /// <summary>
    /// m_valueType keeps the given type even if it is null, in which case IsAssignable and
    /// IsAssignableTo return false. The local type falls back to object only for the display name.
    /// </summary>
    public ExecValue(ExecExpression expression, Type type, object value)
    {
      Kind = value is null ? ExecValueKind.None : ExecValueKind.OK;
      Expression = expression;
      m_valueType = type;
      m_value = value;
      type = type ?? typeof(object);

      TypeIdentifier = GetTypeIdentifier(type, true);

      // A ToString that returns null is shown as NULL_REPR, the same as a null value.
      string vrepr = value?.ToString();
      vrepr ??= NULL_REPR;

      // GetFormattedValueString reads m_valueType, so m_valueType must be assigned before this
      // line.
      ValueString = GetFormattedValueString(vrepr);
      CanExpand = IsExpandable(m_value, m_valueType);
      CanUnroll = CanExpand && m_value is IEnumerable;
    }

    /// <summary>
    /// Uses the runtime type of the value, so a string passed as object is still treated as a
    /// string.
    /// </summary>
    public ExecValue(ExecExpression expression, object value)
    : this(expression, value?.GetType() ?? typeof(object), value) { }

    /// <summary>
    /// Copy constructor.
    /// </summary>
    public ExecValue(ExecValue value)
    {
      // The slot cache is not copied: the field initializer gives the copy an empty dictionary and
      // m_expanded is false, so its first Expand rebuilds the slots. m_value is shared by
      // reference.
      m_exception = value.m_exception;
      m_valueType = value.m_valueType;
      m_value = value.m_value;
      Kind = value.Kind;
      Expression = value.Expression;
      TypeIdentifier = value.TypeIdentifier;
      ValueString = value.ValueString;
      CanExpand = value.CanExpand;
      CanUnroll = value.CanUnroll;
    }

    #endregion

    #region methods

    public bool TryGetException(out Exception exception)
    {
      // True only for values made by Errored with a non-null exception.
      exception = m_exception;
      return !(exception is null);
    }

    /// <summary>
    /// Try to expand the value members.
    /// </summary>
    public bool TryExpand(out ExecSlot[] slots, bool unrollSeqs = true)
    {
      // Exceptions from Expand are logged and swallowed. Resetting m_expanded makes the next call
      // rebuild rather than reuse a partly filled cache.
      slots = null;

      if (!CanExpand)
        return false;

      try
      {
        slots = Expand(unrollSeqs);
        return true;
      }
      catch (Exception e)
      {
        RhinoCode.Logger.Error($"Error expanding value members | {e}");
      }

      m_expanded = false;
      slots = null;
      return false;
    }

    /// <summary>
    /// Try to eval an expression on the value.
    /// </summary>
    public bool TryEval(ExecExpression expression, out ExecValue value)
    {
      // On failure the error is logged and value stays null.
      value = null;

      try
      {
        value = Eval(expression);
        return true;
      }
      catch (Exception e)
      {
        RhinoCode.Logger.Error($"Error eval expression \"{expression}\" to slot | {e}");
      }

      return false;
    }

    /// <summary>
    /// Expand the value to all elementary values. This causes the unrolling of any
    /// sequences into separate elementary values.
    /// </summary>
    public ExecSlot[] Expand() => Expand(true);

    /// <summary>
    /// Expand the value to all elementary fields and maybe unroll the sequences.
    /// </summary>
    public virtual ExecSlot[] Expand(bool unrollSeqs)
    {
      // For a value that can't be unrolled, unroll is false for both Expand(true) and
      // Expand(false), so the second call returns the cached slots.
      if (!CanExpand)
        return Array.Empty<ExecSlot>();

      bool unroll = CanUnroll && unrollSeqs;
      if (m_expanded && m_unrolledSeqs == unroll)
        return m_slots.Values.ToArray();

      // A later slot with the same expression replaces an earlier one, so the result holds one
      // slot per path.
      m_slots.Clear();
      foreach (var slot in ExpandEverything(unrollSeqs))
        m_slots[slot.Expression] = slot;

      m_expanded = true;
      m_unrolledSeqs = unroll;

      return m_slots.Values.ToArray();
    }

    public ExecValue Eval(ExecExpression expression)
    {
      // A None value yields None for any sub-expression instead of Missing.
      if (ExecValueKind.None == Kind)
        return None(expression);

      var etoken = expression.Tokens[0];
      // The cache key is this value's own path extended by the first token only. Deeper tokens are
      // cached by the child value when it evaluates them.
      var curexpr = Expression + ExecExpression.FromToken(etoken);

      // We should not use the member-kind in the map key as different token kinds
      // can yield the same slot kind, e.g. "a[4]", "a.get_Item(4)"...
      if (m_slots.TryGetValue(curexpr, out var value))
        return EvalSlotOrReturn(expression, value);

      // On success the new slot is cached and the remaining tokens are evaluated on it. An
      // unresolved token yields Missing carrying the whole requested expression.
      if (0 != expression.Tokens.Length && TryEval(etoken, out var slot))
      {
        m_slots[curexpr] = slot;
        return EvalSlotOrReturn(expression, slot);
      }

      return Missing(expression);
    }

    /// <summary>
    /// True when a value of the given type could be stored as this value's type. For a string
    /// value, IsAssignable(typeof(object)) is false while IsAssignableTo(typeof(object)) is true.
    /// </summary>
    public virtual bool IsAssignable(Type type)
    {
      if (m_valueType is null)
        return false;

      return m_valueType.IsAssignableFrom(type);
    }

    public virtual bool IsAssignableTo(Type type)
    {
      if (m_valueType is null)
        return false;

      return type.IsAssignableFrom(m_valueType);
    }

    public bool TryGetValue(out object value)
    {
      value = null;
      if (m_value is null)
        return false;

      value = m_value;
      return true;
    }

    /// <summary>
    /// The check uses m_valueType, which may be the type passed to the constructor rather than the
    /// runtime type of m_value.
    /// </summary>
    public bool TryGetValue<T>(out T value)
    {
      value = default(T);
      if (m_value is null)
        return false;

      if (typeof(T).IsAssignableFrom(m_valueType))
      {
        value = (T)m_value;
        return true;
      }
      return false;
    }

    public virtual string GetTypeRepr(bool full) => GetTypeIdentifier(m_valueType, full);

    /// <summary>
    /// Create slot from the id and value. You can return false if
    /// something or someone doesn't allow this slot to be created.
    /// </summary>
    protected virtual bool TryCreateSlot
    (ExecSlotIdentity id, ExecValue value, out ExecSlot slot)
    {
      // The base class allows every slot. Overrides can return false to leave a slot out of Expand
      // and element or member lookups.
      slot = new ExecSlot(id, value);
      return true;
    }

    /// <summary>
    /// Check if the type can be expanded. Has to be done this way since runtime
    /// objects such as geometry can be wrapped by value objects.
    /// </summary>
    protected virtual bool IsExpandable(object v, Type vt)
    {
      // Null values, exact types listed in s_nonExpandables and enums are never expandable.
      if (v is null || vt is null)
        return false;

      if (Array.Exists(s_nonExpandables, (e) => e == vt))
        return false;

      if (v is Enum)
        return false;

      bool expandable;

      // GetFields() and GetProperties() with no flags see only public members. An empty List<int>
      // is still expandable through its public Count and Capacity properties. Any other
      // IEnumerable counts as expandable even if it turns out to be empty.
      if (v is ICollection c)
        expandable = c.Count > 0 || vt.GetFields().Length > 0 || vt.GetProperties().Length > 0;
      else if (v is IEnumerable)
        expandable = true;
      else
        expandable = vt.GetFields().Length > 0 || vt.GetProperties().Length > 0;

      // This might not be a good assumption in every case, for example maybe
      // we only want sequences and this will evaluate and expand block
      // properties. But each case has had a reason to not set this to never.
      if (TryGetDebuggerBrowsable(vt, out var state))
        expandable &= state != DebuggerBrowsableState.Collapsed;

      return expandable;
    }

    /// <summary>
    /// Lookup expands elements in order until the first slot the token matches, building an
    /// ExecValue for each element passed over. IDictionary is tested first because every
    /// IDictionary is also IEnumerable.
    /// </summary>
    protected virtual bool TryEvalElement(ExecExpressionToken token, out ExecSlot slot)
    {
      switch (m_value)
      {
        case IDictionary d:
          foreach (var s in ExpandDictionary(d))
          {
            if (token.Matches(s))
            {
              slot = s;
              return true;
            }
          }
          break;

        case IEnumerable e:
          foreach (var s in ExpandEnumerable(e))
          {
            if (token.Matches(s))
            {
              slot = s;
              return true;
            }
          }
          break;
      }

      slot = null;
      return false;
    }

    protected virtual bool TryEvalMember(ExecExpressionToken token, out ExecSlot slot)
    {
      // Groups are searched from static private to instance public, and the first match wins.
      foreach (var s in ExpandMembers(STATIC_PRIVATE, STATIC_PRIVATE_ACCESS))
      {
        if (token.Matches(s))
        {
          slot = s;
          return true;
        }
      }

      foreach (var s in ExpandMembers(STATIC_PUBLIC, STATIC_PUBLIC_ACCESS))
      {
        if (token.Matches(s))
        {
          slot = s;
          return true;
        }
      }

      foreach (var s in ExpandMembers(INSTANCE_PRIVATE, INSTANCE_PRIVATE_ACCESS))
      {
        if (token.Matches(s))
        {
          slot = s;
          return true;
        }
      }

      foreach (var s in ExpandMembers(INSTANCE_PUBLIC, INSTANCE_PUBLIC_ACCESS))
      {
        if (token.Matches(s))
        {
          slot = s;
          return true;
        }
      }

      slot = null;
      return false;
    }

    protected virtual bool TryEvalCallable(ExecExpressionToken token, out ExecSlot slot)
    {
      // The base class resolves no callable tokens; only overrides do.
      slot = null;
      return false;
    }

    protected bool TryEval(ExecExpressionToken token, out ExecSlot slot)
    {
      // All three token kinds need CanExpand; any other token kind fails.
      switch (token.Kind)
      {
        case ExecExpressionTokenKind.Element:
          if (CanExpand)
            return TryEvalElement(token, out slot);

          break;

        case ExecExpressionTokenKind.Member:
          if (CanExpand)
            return TryEvalMember(token, out slot);

          break;

        case ExecExpressionTokenKind.Callable:
          if (CanExpand)
            return TryEvalCallable(token, out slot);

          break;
      }

      slot = null;
      return false;
    }

    protected IEnumerable<ExecSlot> ExpandEverything(bool unrollSeqs)
    {
      // When unrolling, dictionaries yield only key slots and sequences only index slots, without
      // their members. Enums yield the values of their type. Everything else, or a sequence that
      // is not unrolled, falls through to the four member groups.
      switch (m_value)
      {
        case IDictionary d when unrollSeqs:
          foreach (var s in ExpandDictionary(d))
            yield return s;
          yield break;

        case IEnumerable e when unrollSeqs:
          foreach (var s in ExpandEnumerable(e))
            yield return s;
          yield break;

        case Enum a:
          foreach (var s in ExpandEnum(a))
            yield return s;
          yield break;
      }

      foreach (var s in ExpandMembers(STATIC_PRIVATE, STATIC_PRIVATE_ACCESS))
        yield return s;

      foreach (var s in ExpandMembers(STATIC_PUBLIC, STATIC_PUBLIC_ACCESS))
        yield return s;

      foreach (var s in ExpandMembers(INSTANCE_PRIVATE, INSTANCE_PRIVATE_ACCESS))
        yield return s;

      foreach (var s in ExpandMembers(INSTANCE_PUBLIC, INSTANCE_PUBLIC_ACCESS))
        yield return s;
    }

    protected IEnumerable<ExecSlot> ExpandMembers(BindingFlags flags, ExecSlotAccess access)
    {
      // Within each access group, fields come before properties.
      foreach (var slot in ExpandFields(flags, access))
        yield return slot;

      foreach (var slot in ExpandProperties(flags, access))
        yield return slot;
    }

    protected IEnumerable<ExecSlot> ExpandDictionary(IDictionary dictionary)
    {
      // Every slot records the dictionary's type rather than the entry's type.
      var dictType = dictionary.GetType();

      foreach (var key in dictionary.Keys)
      {
        // Null keys are skipped.
        if (key is null)
          continue;

        string ek;
        // String keys are quoted and others use ToString, so "a" gives ["a"] and 3 gives [3].
        if (typeof(string).IsAssignableFrom(key.GetType()))
          ek = $"[\"{key}\"]";
        else
          ek = $"[{key}]";

        var ge = Expression.EvalGetKey(ek);

        ExecValue eval;
        try
        {
          eval = new ExecValue(ge, dictionary[key]);
        }
        catch (Exception e)
        {
          // A key whose value can't be read becomes an Errored slot, so expansion continues with
          // the next key.
          eval = Errored(ge, e);
          RhinoCode.Logger.Error($"Error getting key value \"{ek}\" | {e}");
        }

        var id = new ExecSlotIdentity(ExecSlotKind.Element, ExecSlotAccess.Default, dictType, ek);
        if (TryCreateSlot(id, eval, out var slot))
          yield return slot;
      }
    }

    protected IEnumerable<ExecSlot> ExpandEnumerable(IEnumerable enumerable)
    {
      // n counts every element, including those TryCreateSlot rejects, so the third element is
      // always [2]. Exceptions from the enumerator itself are not caught here.
      int n = 0;
      var enumType = enumerable.GetType();

      foreach (var e in enumerable)
      {
        var esi = $"[{n}]";
        var eval = new ExecValue(Expression.EvalGetKey(esi), e);
        var id = new ExecSlotIdentity(ExecSlotKind.Element, ExecSlotAccess.Default, enumType, esi);

        if (TryCreateSlot(id, eval, out var slot))
          yield return slot;

        ++n;
      }
    }

    protected IEnumerable<ExecSlot> ExpandEnum(Enum enumeration)
    {
      var enumType = enumeration.GetType();

      // Lists every named value of the enum type, not only the current one. An enum with three
      // members yields three slots, each named "." plus the member name.
      foreach (var current in Enum.GetValues(enumeration.GetType()))
      {
        var esi = "." + current.ToString();
        var eval = new ExecValue(Expression.EvalGet(esi), current);
        var id = new ExecSlotIdentity
        (ExecSlotKind.MemberField, ExecSlotAccess.Default, enumType, esi);

        if (TryCreateSlot(id, eval, out var slot))
          yield return slot;
      }
    }

    protected IEnumerable<ExecSlot> ExpandFields(BindingFlags flags, ExecSlotAccess access)
    {
      // ExactBinding is combined with the caller's flags. Fields marked DebuggerBrowsable Never
      // are skipped.
      foreach (var f in m_valueType.GetFields(flags | BindingFlags.ExactBinding))
      {
        if
        (
          TryGetDebuggerBrowsable(f.GetCustomAttributes(typeof(DebuggerBrowsableAttribute), false), out var state) &&
          state == DebuggerBrowsableState.Never
        )
          continue;

        var efi = "." + f.Name;
        var ge = Expression.EvalGet(efi);

        ExecValue eval;
        try
        {
          eval = new ExecValue(ge, f.GetValue(m_value));
        }
        catch (Exception e)
        {
          // A field that throws on read becomes an Errored slot instead of stopping the expansion.
          eval = Errored(ge, e);
          RhinoCode.Logger.Error($"Error getting filed value \"{f.Name}\" | {e}");
        }

        var id = new ExecSlotIdentity
        (ExecSlotKind.MemberField, access, f.FieldType, efi);

        if (TryCreateSlot(id, eval, out var slot))
          yield return slot;
      }
    }

    protected IEnumerable<ExecSlot> ExpandProperties(BindingFlags flags, ExecSlotAccess access)
    {
      // Indexers are excluded because they can't be read without arguments.
      foreach (var p in m_valueType.GetProperties(flags | BindingFlags.ExactBinding).Where((p) => p.GetIndexParameters().Length == 0))
      {
        if
        (
          TryGetDebuggerBrowsable(p.GetCustomAttributes(typeof(DebuggerBrowsableAttribute), false), out var state) &&
          state == DebuggerBrowsableState.Never
        )
          continue;

        var epi = "." + p.Name;
        var ge = Expression.EvalGet(epi);

        ExecValue eval;
        try
        {
          eval = new ExecValue(ge, p.GetValue(m_value));
        }
        catch (Exception e)
        {
          // Getter exceptions become Errored slots, so one failing property doesn't hide the rest.
          eval = Errored(ge, e);
          RhinoCode.Logger.Error($"Error getting property value \"{p.Name}\" | {e}");
        }

        var id = new ExecSlotIdentity
        (ExecSlotKind.MemberProperty, access, p.PropertyType, epi);

        if (TryCreateSlot(id, eval, out var slot))
          yield return slot;
      }
    }

    protected bool TryEvalSlotOrReturn
    (ExecExpression expression, ExecValue source, out ExecValue value)
    {
      // With one token left the source is the result. Otherwise MoveRight yields the remaining
      // tokens and evaluation continues on the source.
      if (1 == expression.Tokens.Length)
      {
        value = source;
        return true;
      }

      return source.TryEval(expression.MoveRight(), out value);
    }

    protected ExecValue EvalSlotOrReturn(ExecExpression expression, ExecValue source)
    {
      if (1 == expression.Tokens.Length)
        return source;

      return source.Eval(expression.MoveRight());
    }

    protected string GetFormattedValueString(string valueString)
    {
      // String values are shown as C# literals with quotes and escapes, so a"b becomes "a\"b" and
      // embedded newlines stay on one line as \n.
      if (IsAssignableTo(typeof(string)))
      {
        // Symbol display utilities important for C# syntax
        // based formating, which is the best we can have since
        // we can't easily insert colors into the value lbox.
        return SymbolDisplay.FormatLiteral(valueString, true);
      }

      // As ideal as it would be we don't have the space to
      // display whatever multiline, so instead we just... yeah
      int li = valueString.IndexOf('\n');
      // Other values keep only the text before the first newline, so "line1\nline2" shows as
      // "line1".
      if (li >= 0)
        return valueString.Substring(0, li);

      return valueString;
    }

    protected static bool TryGetDebuggerBrowsable
    (object[] attrs, out DebuggerBrowsableState state)
    {
      // Only the first attribute is read. With no attribute, state is Never and false is returned.
      state = DebuggerBrowsableState.Never;
      if (attrs is not null && attrs.Length > 0)
      {
        state = (attrs[0] as DebuggerBrowsableAttribute).State;
        return true;
      }

      return false;
    }

    #endregion

    #region Equals and GetHashCode

    public virtual bool Equals(ExecValue other)
    {
      if (other is null)
        return false;

      // Two values with no stored object are equal whatever their kind, so Missing equals None.
      // One empty and one present are unequal. Otherwise the stored objects' Equals decides.
      bool ta = this.TryGetValue(out object va);
      bool tb = other.TryGetValue(out object vb);
      if (!ta || !tb)
        return ta == tb;

      return va.Equals(vb);
    }

    public override bool Equals(object obj)
    {
      if (obj is null)
        return false;
      if (ReferenceEquals(this, obj))
        return true;

      return Equals(obj as ExecValue);
    }

    /// <summary>
    /// The hash depends only on TypeIdentifier, so all values with the same displayed type share a
    /// hash.
    /// </summary>
    public override int GetHashCode() => TypeIdentifier.GetHashCode();
    #endregion
  }
}
