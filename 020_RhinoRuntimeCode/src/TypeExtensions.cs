/*
 * Reflection helpers that map between C# keyword names and CLR types and render types and members
 * as C#-like strings. The two tables serve opposite directions: full CLR names to keywords for
 * rendering, and keyword, short or full names to types for lookup. Type resolution scans every
 * assembly loaded in the current AppDomain, ignoring static classes and any assembly whose lookup
 * throws. The Repr methods recurse through GetTypeRepr for parameters, array elements and generic
 * arguments. ConvertName then keeps or strips the namespace depending on full.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;

namespace Rhino.Runtime.Code
{
  static class TypeExtensions
  {
    /// <summary>
    /// Keyed by CLR full names; IntPtr and UIntPtr render as nint and nuint.
    /// </summary>
    static readonly Dictionary<string, string> s_primitiveNames =
      new Dictionary<string, string>
        {
          { typeof(bool).FullName, "bool" },
          { typeof(byte).FullName, "byte" },
          { typeof(sbyte).FullName, "sbyte" },
          { typeof(decimal).FullName, "decimal" },
          { typeof(double).FullName, "double" },
          { typeof(float).FullName, "float" },
          { typeof(int).FullName, "int" },
          { typeof(uint).FullName, "uint" },
          { "System.IntPtr", "nint" },
          { "System.UIntPtr", "nuint" },
          { typeof(long).FullName, "long" },
          { typeof(ulong).FullName, "ulong" },
          { typeof(short).FullName, "short" },
          { typeof(ushort).FullName, "ushort" },
          { typeof(char).FullName, "char" },
          { typeof(object).FullName, "object" },
          { typeof(string).FullName, "string" },
          { typeof(void).FullName, "void" }
        };

    /// <summary>
    /// Accepts the keyword, the short name and the full name, so "int", "Int32" and "System.Int32"
    /// all give Int32. nint and nuint are reachable only through their keywords.
    /// </summary>
    static readonly Dictionary<string, Type> s_primitiveTypes =
      new Dictionary<string, Type>
        {
          { "bool", typeof(bool)}, { typeof(bool).Name, typeof(bool)}, { typeof(bool).FullName, typeof(bool)},
          { "byte", typeof(byte)}, { typeof(byte).Name, typeof(byte)}, { typeof(byte).FullName, typeof(byte)},
          { "sbyte", typeof(sbyte)}, { typeof(sbyte).Name, typeof(sbyte)}, { typeof(sbyte).FullName, typeof(sbyte)},
          { "decimal", typeof(decimal)}, { typeof(decimal).Name, typeof(decimal)}, { typeof(decimal).FullName, typeof(decimal) },
          { "double", typeof(double)}, { typeof(double).Name, typeof(double)}, { typeof(double).FullName, typeof(double) },
          { "float", typeof(float)}, { typeof(float).Name, typeof(float)}, { typeof(float).FullName, typeof(float) },
          { "int", typeof(int)}, { typeof(int).Name, typeof(int)}, { typeof(int).FullName, typeof(int)},
          { "uint", typeof(uint)}, { typeof(uint).Name, typeof(uint)}, { typeof(uint).FullName, typeof(uint)},
          { "nint", typeof(nint)}, { "nuint", typeof(nuint)},
          { "long", typeof(long)}, { typeof(long).Name, typeof(long)}, { typeof(long).FullName, typeof(long)},
          { "ulong", typeof(ulong)}, { typeof(ulong).Name, typeof(ulong)}, { typeof(ulong).FullName, typeof(ulong)},
          { "short", typeof(short)}, { typeof(short).Name, typeof(short)}, { typeof(short).FullName, typeof(short)},
          { "ushort", typeof(ushort)}, { typeof(ushort).Name, typeof(ushort)},  { typeof(ushort).FullName, typeof(ushort)},
          { "char", typeof(char)}, { typeof(char).Name, typeof(char)}, { typeof(char).FullName, typeof(char) },
          { "object", typeof(object)}, { typeof(object).Name, typeof(object)}, { typeof(object).FullName, typeof(object) },
          { "string", typeof(string)}, { typeof(string).Name, typeof(string)}, { typeof(string).FullName, typeof(string) },
          { "void", typeof(void)}, { typeof(void).Name, typeof(void)}, { typeof(void).FullName, typeof(void)},
        };

    public static bool IsPrimitive(string name)
    {
      return s_primitiveTypes.ContainsKey(name);
    }

    public static bool IsStatic(this Type type)
    {
      // C# static classes are emitted as abstract and sealed, so this pair identifies them.
      return type.IsSealed && type.IsAbstract;
    }

    public static bool IsGenericType(this Type type, Type genericType)
    {
      // Walks only the base-class chain and compares each level's generic definition, so a class
      // deriving from List<int> matches typeof(List<>). Interfaces are not inspected, and object
      // ends the walk.
      while (type != null && type != typeof(object))
      {
        var typeMoniker = type.IsGenericType ? type.GetGenericTypeDefinition() : type;
        if (genericType == typeMoniker) return true;
        type = type.BaseType;
      }

      return false;
    }

    public static bool TryGetPrimitiveType(string name, out Type type)
    {
      return s_primitiveTypes.TryGetValue(name, out type);
    }

    public static bool TryGetLoadedType(string name, out Type type)
    {
      type = null;
      // The first assembly in GetAssemblies order that resolves name to a non-static type wins; an
      // assembly whose GetType throws is skipped.
      foreach (var assembly in AppDomain.CurrentDomain.GetAssemblies())
      {
        try
        {
          var assemblyType = assembly.GetType(name);
          if (null != assemblyType && (!assemblyType.IsStatic()))
          {
            type = assemblyType;
            return true;
          }
        }
        catch
        {
          continue;
        }
      }
      return false;
    }

    public static bool TryGetLoadedType(IEnumerable<string> namespaces, string name, out Type type)
    {
      type = null;
      // Candidates are each namespace-qualified name followed by the bare name: namespaces System
      // and Rhino with Guid give System.Guid, Rhino.Guid, Guid. Assemblies form the outer loop, so
      // an earlier assembly beats an earlier namespace.
      var names = namespaces.Select(ns => $"{ns}.{name}").Append(name).ToArray();
      foreach (var assembly in AppDomain.CurrentDomain.GetAssemblies())
      {
        foreach (var fullName in names)
        {
          try
          {
            var assemblyType = assembly.GetType(fullName);
            if (null != assemblyType && (!assemblyType.IsStatic()))
            {
              type = assemblyType;
              return true;
            }
          }
          catch
          {
            continue;
          }
        }
      }
      // Falls back to the single-name search when no candidate resolved.
      return TryGetLoadedType(name, out type);
    }

    public static bool TryGetDefaultValue(this Type type, out object value)
    {
      value = null;
      if (type.IsValueType)
      {
        // Value types get their boxed default value; reference types report false with value null.
        value = Activator.CreateInstance(type);
        return true;
      }

      return false;
    }

    public static object GetDefaultValue(this Type type)
    {
      if (type.IsValueType) return Activator.CreateInstance(type);

      return null;
    }

    public static string GetCtorRepr(this ConstructorInfo ctorInfo, bool full = true)
    {
      // Constructors are named after their declaring type, for example
      // "System.Text.StringBuilder(int)" when full is true.
      return GetCallableRepr(ctorInfo, GetTypeRepr(ctorInfo.DeclaringType, full), full);
    }

    public static string GetMethodRepr(this MethodInfo methodInfo, bool full = true)
    {
      var name = methodInfo.Name;
      if (methodInfo.IsGenericMethod)
      {
        // Generic methods show their type arguments, or the parameter names for open definitions,
        // before the parameter list.
        name = GetGenericRepr(name, methodInfo.GetGenericArguments(), full);
      }
      return GetCallableRepr(methodInfo, name, full);
    }

    public static string GetMethodRepr(this MethodBase mbase, bool full = true)
    {
      var name = mbase.Name;
      return GetCallableRepr(mbase, name, full);
    }

    public static string GetEventRepr(this EventInfo eventInfo, bool full = true)
    {
      // Events, properties and fields are prefixed with the declaring type's namespace only, not
      // the type name, so String.Length gives System.Length when full is true.
      return ConvertName(eventInfo.DeclaringType, eventInfo.Name, full);
    }

    public static string GetPropRepr(this PropertyInfo propInfo, bool full = true)
    {
      return ConvertName(propInfo.DeclaringType, propInfo.Name, full);
    }

    public static string GetFieldRepr(this FieldInfo fieldInfo, bool full = true)
    {
      return ConvertName(fieldInfo.DeclaringType, fieldInfo.Name, full);
    }

    public static string GetTypeRepr(this Type type, bool full = true)
    {
      if (null == type) throw new ArgumentNullException(nameof(type));
      // FullName is null for generic parameters, hence the fallbacks. Nested types have '+' turned
      // into '.'.
      var name = type.FullName??type.Name??string.Empty;
      name = name.Replace("+", ".");
      if (s_primitiveNames.TryGetValue(name, out var primitiveName))
      {
        return primitiveName;
      }
      else if (type.IsArray)
      {
        // Arrays recurse on the element type and append brackets.
        return GetTypeRepr(type.GetElementType(), full) + "[]";
      }
      else if (type.IsGenericParameter)
      {
        return name;
      }
      else if (type.IsGenericType
        || type.IsGenericTypeDefinition
        || type.IsConstructedGenericType)
      {
        // Cutting at the backtick drops the arity and, for constructed types, the bracketed
        // argument list in FullName. List<int> therefore renders as
        // System.Collections.Generic.List<int>, or as List<int> when full is false.
        var genName = GetGenericRepr(name, type.GenericTypeArguments, full);
        return ConvertName(type, genName, full);
      }
      else
      {
        return ConvertName(type, name, full);
      }
    }

    static string GetCallableRepr(MethodBase mbase, string name, bool full)
    {
      var sb = new StringBuilder();
      sb.Append(name);
      sb.Append('(');
      sb.Append(string.Join(", ", mbase.GetParameters().Select(p => GetTypeRepr(p.ParameterType, full))));
      sb.Append(')');
      return sb.ToString();
    }

    static string GetGenericRepr(string name, Type[] genericParams, bool full)
    {
      // Everything from the first backtick on is dropped before the rendered arguments are
      // appended.
      var iof = name.IndexOf('`');
      if (iof > -1)
      {
        name = name.Substring(0, iof);
      }

      var sb = new StringBuilder();
      sb.Append(name);
      sb.Append('<');
      sb.Append(string.Join(", ", genericParams.Select(gta => GetTypeRepr(gta, full))));
      sb.Append('>');
      return sb.ToString();
    }

    static string ConvertName(Type type, string name, bool full)
    {
      return ConvertName(type.Namespace, name, full);
    }

    static string ConvertName(string nameSpace, string name, bool full)
    {
      // Types without a namespace keep their name unchanged.
      if (string.IsNullOrEmpty(nameSpace)) return name;

      var nsDot = nameSpace + ".";
      // When full is true the namespace is added unless already present; otherwise a leading
      // namespace is stripped, so System.Text with System.Text.StringBuilder gives StringBuilder.
      if (full)
      {
        if (name.StartsWith(nsDot)) return name;

        return nameSpace + "." + name;
      }
      else
      {
        if (name.StartsWith(nsDot))
        {
          return name.Substring(nameSpace.Length + 1);
        }

        return name;
      }
    }
  }
}
