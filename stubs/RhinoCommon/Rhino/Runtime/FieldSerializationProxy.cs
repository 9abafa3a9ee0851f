// Stand-in helper: binary serialization of stand-in host objects (geometry, fonts...) field by field.
using System;
using System.Reflection;
using System.Runtime.Serialization;

namespace Rhino.Runtime
{
  /// <summary>
  /// Written in place of a host object: its type and the values of its serializable fields.
  /// On reading it gives back a new object of that type holding those values.
  /// </summary>
  [Serializable]
  internal sealed class FieldSerializationProxy : ISerializable, IObjectReference
  {
    readonly Type m_type;
    readonly object[] m_values;

    internal static void Write(object source, SerializationInfo info)
    {
      Type type = source.GetType();
      MemberInfo[] members = FormatterServices.GetSerializableMembers(type);
      object[] values = FormatterServices.GetObjectData(source, members);
      info.SetType(typeof(FieldSerializationProxy));
      info.AddValue("type", type.AssemblyQualifiedName);
      info.AddValue("count", values.Length);
      for (int i = 0; i < values.Length; i++)
        info.AddValue("v" + i, values[i], typeof(object));
    }

    FieldSerializationProxy(SerializationInfo info, StreamingContext context)
    {
      m_type = Type.GetType(info.GetString("type"), true);
      int count = info.GetInt32("count");
      m_values = new object[count];
      for (int i = 0; i < count; i++)
        m_values[i] = info.GetValue("v" + i, typeof(object));
    }

    public void GetObjectData(SerializationInfo info, StreamingContext context)
    {
      throw new NotSupportedException("The proxy itself is never written.");
    }

    public object GetRealObject(StreamingContext context)
    {
      object target = FormatterServices.GetUninitializedObject(m_type);
      MemberInfo[] members = FormatterServices.GetSerializableMembers(m_type);
      FormatterServices.PopulateObjectMembers(target, members, m_values);
      return target;
    }
  }
}
