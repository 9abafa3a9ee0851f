using System;
using System.Linq;
using System.Reflection;

namespace Rhino.Runtime.Code.Serialization
{
  /// <summary>
  /// Specifies a serializer for a given class. The serializer can be an
  /// Enclosing type or an external type.
  /// Serializers implement one of two interfaces:
  /// 1. IDataSerializer - used for a special format - or writing arbitrary data,
  ///       such as writing a value without a name 
  /// 2. IDataTypeSerializer - used for writing type information
  /// </summary>
  [AttributeUsage(AttributeTargets.Class | AttributeTargets.Interface, Inherited = false, AllowMultiple = false)]
  public sealed class DataSerializerAttribute : Attribute
  {
    /// <summary>
    /// Handler chosen by the default Attribute or user
    /// </summary>
    public Type HandlerType { get; }

    public DataSerializerAttribute(Type type)
    {
      // Checked when the attribute is constructed, so a bad handler type throws as soon as the
      // attribute is read through reflection.
      bool isValid = s_interfaces.Any((i) => i.IsAssignableFrom(type));
      if (!isValid)
      {
        throw new SerializationException($"{type} must implement {nameof(IDataTypeSerializer)} or {nameof(IDataSerializer)}");
      }

      HandlerType = type;
    }

    /// <summary>
    /// Writes an instance of type T using the custom serializer attribute.
    /// </summary>
    /// <typeparam name="TSerializable">Type to serialize</typeparam>
    /// <param name="writer">Target of serialization</param>
    /// <param name="data">Data to serialize</param>
    public void Write<TSerializable>(IWriter writer, ISerializable data) where TSerializable : ISerializable
    {
      // A new handler is made on every call. HandlerType needs a public parameterless constructor.
      var inst = CreateHandler();
      // Tried in order: type serializer, then typed serializer, then raw serializer. The first
      // that returns true wins. With a type serializer, the data writes its own body after the
      // type.
      if (inst is IDataTypeSerializer instTypeHandler &&
          instTypeHandler.TryWriteType(writer, data.GetType()))
      {
        data.Write(writer);
        return;
      }
      else if (inst is IDataSerializer<TSerializable> instSerializer &&
               instSerializer.TryWrite(writer, data))
      {
        return;
      }
      else if (inst is IDataSerializer rawSerializer &&
               rawSerializer.TryWrite(writer, data))
      {
        return;
      }

      // Reached only when every route declined.
      throw new SerializationException($"{inst} failed to write {data}");
    }

    /// <summary>
    /// Reads an instance of type T using the custom serializer attribute.
    /// </summary>
    /// <typeparam name="TSerializable">Type to serialize</typeparam>
    /// <param name="reader">Source to read from</param>
    public TSerializable Read<TSerializable>(IReader reader) where TSerializable : ISerializable
    {
      var inst = CreateHandler();
      if (inst is IDataTypeSerializer instTypeHandler &&
          instTypeHandler.TryReadType(reader, out var dataType))
      {
        // The type read from the stream picks the concrete class, which may derive from
        // TSerializable.
        TSerializable data = CreateInstance<TSerializable>(dataType);

        data.Read(reader);
        return data;
      }
      else if (inst is IDataSerializer<TSerializable> instSerializer &&
               instSerializer.TryRead(reader, out TSerializable value))
      {
        return value;
      }
      else if (inst is IDataSerializer rawSerializer &&
               rawSerializer.TryRead(reader, out ISerializable data))
      {
        // Throws InvalidCastException if the raw serializer produced another type.
        return (TSerializable)data;
      }

      throw new SerializationException($"{HandlerType} failed to read");
    }

    static readonly Type[] s_interfaces = new[]
    {
      typeof(IDataTypeSerializer),
      typeof(IDataSerializer)
    };

    static readonly BindingFlags s_flags = BindingFlags.Public
                                | BindingFlags.NonPublic
                                | BindingFlags.Instance;

    private object CreateHandler()
    {
      return Activator.CreateInstance(HandlerType);
    }

    private static bool TryGetSerializer(Type typeToConvert, out DataSerializerAttribute serializer)
    {
      // Inherited = false, so only an attribute on this exact type is found, not one on a base
      // type.
      var attribute = typeToConvert.GetCustomAttribute<DataSerializerAttribute>();
      if (attribute != null)
      {
        serializer = attribute;
        return true;
      }

      serializer = null;
      return false;
    }

    private static TSerializable CreateInstance<TSerializable>(Type typeToConvert)
    where TSerializable : ISerializable
    {

      TSerializable instance = default(TSerializable);

      // Non-public constructors are included. The first one marked DataConstructor wins and must
      // take no parameters, since it is invoked with an empty argument array.
      var constructors = typeToConvert.GetConstructors(s_flags);
      foreach (var constructor in constructors)
      {
        var attr = constructor.GetCustomAttribute<DataConstructorAttribute>();
        if (attr != null)
        {
          instance = (TSerializable)constructor.Invoke(new object[] { });
          break;
        }
      }

      if (null == instance)
      {
        // Without a marked constructor, a public parameterless one is required.
        instance = (TSerializable)Activator.CreateInstance(typeToConvert);
      }

      return instance;
    }

    public static void Write<TSerializable>(IWriter writer, TSerializable data)
    where TSerializable : ISerializable
    {
      // The attribute is looked up on the static type TSerializable, not on the runtime type of
      // data.
      if (TryGetSerializer(typeof(TSerializable), out var serializer))
      {
        serializer.Write<TSerializable>(writer, data);
      }
      else
      {
        data.Write(writer);
      }
    }

    public static TSerializable Read<TSerializable>(IReader reader, Type type)
    where TSerializable : ISerializable
    {
      TSerializable data;
      // Here the lookup uses the passed type, which may differ from TSerializable.
      if (TryGetSerializer(type, out var serializer))
      {
        data = serializer.Read<TSerializable>(reader);
      }
      else
      {
        data = CreateInstance<TSerializable>(type);
        data.Read(reader);
      }
      return data;
    }
  }

  /// <summary>
  /// Indicates a constructor to use when creating an instance of this class.
  /// Useful if an object has multiple constructors, or the constructor is not
  /// public.
  /// </summary>
  [AttributeUsage(AttributeTargets.Constructor, Inherited = false, AllowMultiple = false)]
  public sealed class DataConstructorAttribute : Attribute
  {
  }

  /// <summary>
  /// Attaches a custom name to an Enumeration Value. Typically used
  /// when an Enum contains illegal characters, and thus can't be a symbolic
  /// value. For example ModuleType.C++, could be renamed to ModuleType.Cpp.
  /// </summary>
  [AttributeUsage(AttributeTargets.Field, Inherited = false, AllowMultiple = false)]
  public sealed class EnumValueNameAttribute : Attribute
  {
    public string Name { get; }

    public EnumValueNameAttribute(string name)
    {
      Name = name;
    }
  }
}
