/*
 * Gives a Rhino3D project's folders their own type, passing the id, location and both read-only
 * flags unchanged to the project path base.
 */
using System;
using Rhino.Runtime.Code.Projects;
using Rhino.Runtime.Code.Serialization;

namespace RhinoCodePlatform.Projects
{
  /// <summary>
  /// A folder of a Rhino3D project.
  /// </summary>
  public class Rhino3DProjectPath : ProjectPath
  {
    [DataConstructor]
    protected Rhino3DProjectPath() { }

    public Rhino3DProjectPath(Guid id, Uri uri, bool readOnly, bool readOnlyCollection)
      : base(id, uri, readOnly, readOnlyCollection) { }
  }
}
