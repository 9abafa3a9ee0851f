/*
 * Holds the values of named parameters for one conversion direction, each wrapped in a ParamValue
 * that also carries its converter. Callers fill the set with Set, read it with Get or TryGet,
 * attach converters by name, and then run Convert, Marsh or the combined pass chosen by
 * ConvertPolicy. Missing.Value marks an entry without a value: Set refuses it, while Get and
 * TryGet treat it like an absent name. Entries live in a concurrent dictionary keyed by parameter
 * name.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Rhino.Runtime.Code;

namespace Rhino.Runtime.Code.Execution
{
  public abstract class ParamValueSet : IParamValueSet, IEquatable<ParamValueSet>
  {
    /// <summary>
    /// ParamValue must be a reference type, since SetConverter assigns a property through the
    /// indexer, so changing an entry in place affects every holder of that object.
    /// </summary>
    protected readonly ConcurrentDictionary<string, ParamValue> m_values = new ConcurrentDictionary<string, ParamValue>();

    public ConvertPolicy ConvertPolicy { get; set; } = ConvertPolicy.ConvertAndMarshByLanguage;
    public ConvertDirection Direction { get; }

    public bool ResetOnConvertError { get; set; }

    public IEnumerable<string> Parameters => m_values.Keys.ToList();

    public ParamValueSet(ConvertDirection direction)
    {
      Direction = direction;
    }

    public ParamValueSet(ParamValueSet paramValueSet)
    {
      // The copy gets its own dictionary but shares the ParamValue objects, so converter changes
      // and value resets on an existing entry show in both sets, while Set replaces entries and
      // affects only the set it is called on.
      m_values = new ConcurrentDictionary<string, ParamValue>(paramValueSet.m_values);
      Direction = paramValueSet.Direction;

      ConvertPolicy = paramValueSet.ConvertPolicy;
      ResetOnConvertError = paramValueSet.ResetOnConvertError;

    }
    #region Set/Get/Has/Try functions

    public object this[string name]
    {
      // Unlike Get, the getter returns Missing.Value unchanged and throws KeyNotFoundException for
      // an unknown name; the setter goes through Set and so rejects Missing.Value.
      get { return this.m_values[name].Value; }
      set { Set(name, value); }
    }

    public bool Contains(string name)
    {
      return m_values.ContainsKey(name);
    }

    public bool Contains(Param param)
    {
      return Contains(param.Name);
    }

    public object Get(string name)
    {
      // Throws KeyNotFoundException both for an unknown name and for an entry whose value is
      // Missing.Value.
      var res = m_values[name].Value;
      if (Missing.Value == res)
        throw new KeyNotFoundException();
      return res;
    }

    public object Get(Param param)
    {
      return Get(param.Name);
    }

    public bool TryGet(string name, out object value)
    {
      value = null;
      if (m_values.TryGetValue(name, out var res))
      {
        if (Missing.Value == res.Value) //Missing is not the way to go, as it does not indicate that it really is a value for the parameter
          return false;

        // A stored null is returned here with true, while TryGet<TValue> returns false for it.
        value = res.Value;
        return true;
      }
      return false;
    }

    public bool TryGet(Param param, out object value)
    {
      return TryGet(param.Name, out value);
    }
    public TValue Get<TValue>(string name)
    {
      // A plain cast with no checks: a wrong type throws InvalidCastException, and a null value
      // read as a non-nullable value type throws NullReferenceException.
      return (TValue)m_values[name].Value;
    }

    public TValue Get<TValue>(Param param)
    {
      return Get<TValue>(param.Name);
    }

    public bool TryGet<TValue>(string name, out TValue value)
    {
      value = default(TValue);
      if (m_values.TryGetValue(name, out var res))
      {
        if (res.Value == null)
          return false;

        if (Missing.Value == res.Value) //Missing is not the way to go, as it does not indicate that it really is a value for the parameter
          return false;

        // Only reference and boxing assignability counts, with no numeric conversion: a stored int
        // 5 read as double returns false.
        if (typeof(TValue).IsAssignableFrom(res.Value.GetType()))
        {
          value = (TValue)res.Value;
          return true;
        }
      }
      return false;
    }

    public bool TryGet<TValue>(Param param, out TValue value)
    {
      return TryGet(param.Name, out value);
    }

    public void Set(string name)
    {
      if (m_values.TryGetValue(name, out var prevResult))
      {
        prevResult.ResetValue();
        return;
      }
      // A new entry is built from the two flags alone, without a value.
      m_values[name] = new ParamValue(true, true);
    }

    public void Set(Param param)
    {
      if (m_values.TryGetValue(param.Name, out var prevResult))
      {
        // An existing strict param whose value type has a default is reset to that default; any
        // other entry is reset as in Set(string).
        if (param.IsStrict && param.ValueType.Type.TryGetDefaultValue(out var defVal))
          prevResult.ResetValue(defVal);
        else
          prevResult.ResetValue();
      }
      else
        m_values[param.Name] = new ParamValue(param, canMarsh: true, canReset: true);
    }

    public void Set(string name, object value, bool canMarsh = true, bool canReset = true)
    {
      // Missing.Value is the no-value marker, so it cannot be stored.
      if (Missing.Value == value)
        throw new ArgumentException($"Can not set value to {typeof(Missing).FullName}");

      if (m_values.TryGetValue(name, out var prevResult))
      {
        // The old entry is replaced by a new ParamValue built from it and the new value, rather
        // than changed in place.
        m_values[name] = new ParamValue(prevResult, value, canMarsh, canReset);
      }
      else
      {
        m_values[name] = new ParamValue(value, canMarsh, canReset);
      }
    }
    public void Set(Param param, object value, bool canMarsh = true, bool canReset = true)
    {
      if (Missing.Value == value)
        throw new ArgumentException($"Can not set value to {typeof(Missing).FullName}");

      if (param.IsStrict)
      {
        // A null value is checked as object, so a strict param accepts null only when its value
        // type is assignable from object.
        Type type = value?.GetType() ?? typeof(object);
        if (!param.ValueType.Type.IsAssignableFrom(type))
          throw new Exception("value type does not match param type");
      }
      if (m_values.TryGetValue(param.Name, out var prevResult))
      {
        m_values[param.Name] = new ParamValue(prevResult, value, canMarsh, canReset);
      }
      else
      {
        m_values[param.Name] = new ParamValue(value, canMarsh, canReset);
      }
    }

    public bool TrySet(string name, object value, bool canMarsh = true, bool canReset = true)
    {
      // Any exception from Set, such as the Missing.Value check, is swallowed and reported as
      // false.
      try
      {
        Set(name, value, canMarsh, canReset);
        return true;
      }
      catch
      {
      }
      return false;
    }


    public bool TrySet(Param param, object value, bool canMarsh = true, bool canReset = true)
    {
      try
      {
        // The param is passed on, so the strict type check of Set(Param, ...) runs here too.
        Set(param, value, canMarsh, canReset);
        return true;
      }
      catch
      {
      }
      return false;
    }
    #endregion Set/Get/Has/Try functions

    #region converter functions

    public IParamValueConverter GetConverter(string name)
    {
      return m_values[name].Converter;
    }

    public IParamValueConverter GetConverter(Param param)
    {
      return m_values[param.Name].Converter;
    }

    public bool TryGetConverter(string name, out IParamValueConverter converter)
    {
      return TryGetConverter<IParamValueConverter>(name, out converter);
    }

    public bool TryGetConverter(Param param, out IParamValueConverter converter)
    {
      return TryGetConverter<IParamValueConverter>(param.Name, out converter);
    }

    public bool TryGetConverter<TConverter>(string name, out TConverter converter)
    {
      converter = default(TConverter);
      if (m_values.TryGetValue(name, out var res))
      {
        // An entry without a converter fails the type test and returns false.
        if (res.Converter is TConverter)
        {
          converter = (TConverter)res.Converter;
          return true;
        }
      }
      return false;
    }

    public bool TryGetConverter<TConverter>(Param param, out TConverter converter)
    {
      return TryGetConverter<TConverter>(param.Name, out converter);
    }

    public void SetConverter(string name, IParamValueConverter converter)
    {
      // Throws KeyNotFoundException for an unknown name; TrySetConverter returns false instead.
      m_values[name].Converter = converter;

    }

    public void SetConverter(Param param, IParamValueConverter converter)
    {
      m_values[param.Name].Converter = converter;
    }

    public bool TrySetConverter(string name, IParamValueConverter converter)
    {
      if (m_values.TryGetValue(name, out var value))
      {
        value.Converter = converter;
        return true;
      }
      return false;
    }

    public bool TrySetConverter(Param param, IParamValueConverter converter)
    {
      return TrySetConverter(param.Name, converter);
    }
    #endregion converter functions

    #region Convert/Marsh Functions

    public void ConvertAndMarsh(Code code)
    {
      Convert(ConvertPolicy, code);
    }

    public void Convert(ConvertPolicy policy, Code code)
    {
      // Skip and MarshByLanguage do nothing here; the two Convert cases call Convert(), which
      // checks the set's own ConvertPolicy rather than the policy argument.
      switch (policy)
      {
        case ConvertPolicy.Skip:
        case ConvertPolicy.MarshByLanguage:
          break;
        case ConvertPolicy.Convert:
        case ConvertPolicy.ConvertAndMarshByLanguage:
          Convert();
          break;
        case ConvertPolicy.Marsh:
          Marsh(code);
          break;

        case ConvertPolicy.ConvertAndMarsh:
          if (code == null)
            throw new ParamConverterException("code can not be null when marshalling values");

          switch (Direction)
          {
            case ConvertDirection.Incoming:
            default:
              foreach (var paramVal in m_values)
              {
                var paramName = paramVal.Key;
                var val = paramVal.Value;
                val.Convert(paramName, Direction, ResetOnConvertError);
                // Incoming values are converted first and then marshalled, but only when the
                // value's converter cannot marshal; any direction other than Outgoing takes this
                // path.
                if (!val.ConverterCanMarsh)
                {
                  val.Marsh(code, paramName, Direction, ResetOnConvertError);
                }
              }
              break;
            case ConvertDirection.Outgoing:
              foreach (var paramVal in m_values)
              {
                var paramName = paramVal.Key;
                var val = paramVal.Value;
                // Outgoing values run the same steps in reverse: marshalling first, then
                // conversion.
                if (!val.ConverterCanMarsh)
                {
                  val.Marsh(code, paramName, Direction, ResetOnConvertError);
                }
                val.Convert(paramName, Direction, ResetOnConvertError);
              }
              break;
          }
          break;
      }
    }

    public void Convert()
    {
      if (ConvertPolicy.HasFlag(ConvertPolicy.Convert))
      {
        foreach (var paramVal in m_values)
        {
          paramVal.Value.Convert(paramVal.Key, Direction, ResetOnConvertError);
        }
      }
    }

    public void Marsh(Code code)
    {
      // The null check comes before the policy check, so a null code throws even when
      // ConvertPolicy lacks the Marsh flag.
      if (code == null)
        throw new ParamConverterException("code can not be null when marshalling values");
      if (ConvertPolicy.HasFlag(ConvertPolicy.Marsh))
      {
        foreach (var paramVal in m_values)
        {
          paramVal.Value.Marsh(code, paramVal.Key, Direction, ResetOnConvertError);
        }
      }
    }
    #endregion Convert/Marsh Functions

    #region ValueReset Functions

    public void Reset()
    {
      // Removes every entry, names included, whereas ResetValues keeps the names and resets each
      // value.
      m_values.Clear();
    }

    public void ResetValue(string name)
    {
      m_values[name].ResetValue();
    }

    public void ResetValue(Param param)
    {
      m_values[param.Name].ResetValue();
    }

    public bool TryResetValue(string name)
    {
      if (m_values.TryGetValue(name, out var paramVal))
      {
        paramVal.ResetValue();
        return true;
      }
      return false;
    }

    public bool TryResetValue(Param param)
    {
      if (m_values.TryGetValue(param.Name, out var paramVal))
      {
        paramVal.ResetValue();
        return true;
      }
      return false;
    }

    public void ResetValues()
    {
      foreach (var name in m_values.Keys)
      {
        m_values[name].ResetValue();
      }
    }

    public void ResetValues(IEnumerable<Param> parameters)
    {
      foreach (var param in parameters)
      {
        // Parameters without an entry are skipped.
        if (m_values.TryGetValue(param.Name, out var paramVal))
        {
          paramVal.ResetValue();
        }
      }
    }
    #endregion ValueReset Functions

    public static bool operator !=(ParamValueSet left, ParamValueSet right)
    {
      return !(left == right);
    }

    public static bool operator ==(ParamValueSet left, ParamValueSet right)
    {
      if (left is null)
        return right is null;

      return left.Equals(right);
    }

    public virtual bool Equals(ParamValueSet other)
    {
      if (other is null)
        return false;
      // Equality compares only parameter names, in enumeration order, and ignores values,
      // converters and policies.
      return Parameters.SequenceEqual(other.Parameters);
    }

    public override bool Equals(object obj)
    {
      if (obj is null)
        return false;

      if (ReferenceEquals(this, obj))
        return true;

      // An object that is not a ParamValueSet becomes Equals(null) and so returns false.
      return Equals(obj as ParamValueSet);
    }

    public override int GetHashCode()
    {
      return m_values.GetHashCode();
    }
  }
}
