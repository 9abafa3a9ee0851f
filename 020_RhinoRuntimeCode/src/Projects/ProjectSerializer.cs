using System;
using System.Linq;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Projects
{
  /// <summary>
  /// Writes the concrete type of a project beside its data, so reading creates the same kind of
  /// project (one of a project server's plug-in) back.
  /// </summary>
  public sealed class ProjectSerializer : DataTypeSerializer
  {
    const string TYPE_KEY = "projectType";

    public override bool TryWriteType(IWriter writer, Type dataType)
    {
      writer.WriteString(TYPE_KEY, $"{dataType.FullName}, {dataType.Assembly.GetName().Name}");
      return true;
    }

    public override bool TryReadType(IReader reader, out Type dataType)
    {
      dataType = null;
      if (!reader.TryReadString(TYPE_KEY, out string typeName))
        return false;

      dataType = Type.GetType(typeName, false);
      if (dataType is null)
      {
        // The assembly may have been loaded from a path the loader does not probe.
        string fullName = typeName.Split(',')[0].Trim();
        dataType = AppDomain.CurrentDomain.GetAssemblies()
                            .Select(a => a.GetType(fullName, false))
                            .FirstOrDefault(t => t is not null);
      }

      return dataType is not null && typeof(IProject).IsAssignableFrom(dataType);
    }
  }
}
