// Stand-in for the host's FBX export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileFbxWriteOptions
  {
    public enum FileType { Binary_7 = 0, ASCII_7 = 1, Binary_6 = 2, ASCII_6 = 3 }
    public enum MaterialType { Lambert = 0, Phong = 1 }
    public enum ObjectType { Meshes = 0, Surfaces = 1 }

    public FileType SaveFileAs { get; set; } = FileType.Binary_7;
    public ObjectType SaveObjectsAs { get; set; } = ObjectType.Meshes;
    public MaterialType SaveMaterialsAs { get; set; } = MaterialType.Lambert;
    public Geometry.MeshingParameters MeshingParameters { get; set; } = Geometry.MeshingParameters.Default;

    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
