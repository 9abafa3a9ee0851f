/*
 * Each constructor passes the base constructor a display name, the typed write options turned into
 * a dictionary (null when no options are given) and the file extension.
 */
using Rhino.FileIO;

namespace IOComponents.Rhinoceros.FileIO
{
  // The exporters made from a set of export options.

  internal sealed partial class ModelExporter_3MF
  {
    public ModelExporter_3MF(File3mfWriteOptions options) : base("3MF", options?.ToDictionary(), ".3mf") { }
  }

  internal sealed partial class ModelExporter_NWC
  {
    /// <summary>
    /// The Navisworks Cache and Navisworks exporters take the same options type and differ only in
    /// name and extension.
    /// </summary>
    public ModelExporter_NWC(FileNwdWriteOptions options) : base("Navisworks Cache", options?.ToDictionary(), ".nwc") { }
  }

  internal sealed partial class ModelExporter_NWD
  {
    public ModelExporter_NWD(FileNwdWriteOptions options) : base("Navisworks", options?.ToDictionary(), ".nwd") { }
  }

  internal sealed partial class ModelExporter_STL
  {
    public ModelExporter_STL(FileStlWriteOptions options) : base("STL (Stereolithography)", options?.ToDictionary(), ".stl") { }
  }
}
