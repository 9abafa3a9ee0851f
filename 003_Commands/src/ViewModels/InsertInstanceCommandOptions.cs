using System;
using Commands.Commands;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Commands.ViewModels
{
  /// <summary>
  /// The Insert command's choices that last from one run to the next (the point, scale and
  /// rotation and whether to prompt for them), and the block or file a run inserts with its link
  /// settings and descriptions.
  /// </summary>
  class InsertInstanceCommandOptions
  {
    public InsertInstanceCommandOptions() { }

    /// <summary>The options the host's insert arguments hold.</summary>
    public InsertInstanceCommandOptions(InsertCommandArguments args)
    {
      Document = RhinoDoc.FromRuntimeSerialNumber(args.DocumentId);
      DroppingFileOnRhino = args.DroppingFileOnRhino;
      SourceArchive = args.InsertSourceArchive ? args.SourceArchive : null;
      BlockName = args.BlockName;
      BlockDescription = args.BlockDescription;
      Url = args.Url;
      UrlDescription = args.UrlDescription;
      UpdateType = args.UpdateType;
      LayerStyle = args.LayerStyle;
      SkipNestedLinkedDefinitions = args.SkipNestedLinkedDefinitions;
      PromptInsertionPoint = args.PromptInsertionPoint;
      if (args.InsertionPoint.IsValid)
        InsertionPoint = args.InsertionPoint;
      PromptScale = args.PromptScale;
      UniformlyScale = args.UniformlyScale;
      if (args.Scale.IsValid)
        Scale = new Vector3d(args.Scale);
      PromptRotation = args.PromptRotation;
      Rotation = args.RotationAngle;
    }

    /// <summary>The document the options insert into; null for the shared defaults.</summary>
    public RhinoDoc Document { get; }

    /// <summary>Writes the options into the host's insert arguments.</summary>
    public void CopyTo(InsertCommandArguments args)
    {
      args.DroppingFileOnRhino = DroppingFileOnRhino;
      args.InsertSourceArchive = !string.IsNullOrEmpty(SourceArchive);
      args.SourceArchive = SourceArchive ?? string.Empty;
      args.BlockName = BlockName ?? string.Empty;
      args.BlockDescription = BlockDescription ?? string.Empty;
      args.Url = Url ?? string.Empty;
      args.UrlDescription = UrlDescription ?? string.Empty;
      args.UpdateType = UpdateType;
      args.LayerStyle = LayerStyle;
      args.SkipNestedLinkedDefinitions = SkipNestedLinkedDefinitions;
      args.PromptInsertionPoint = PromptInsertionPoint;
      args.InsertionPoint = InsertionPoint;
      args.PromptScale = PromptScale;
      args.UniformlyScale = UniformlyScale;
      args.Scale = new Point3d(Scale);
      args.PromptRotation = PromptRotation;
      args.RotationAngle = Rotation;
    }

    /// <summary>True when the run inserts a file dropped on the host window.</summary>
    public bool DroppingFileOnRhino { get; set; }
    /// <summary>The model file a block is read from; null for a block of the document.</summary>
    public string SourceArchive { get; set; }
    public string BlockName { get; set; }
    public string BlockDescription { get; set; }
    public string Url { get; set; }
    public string UrlDescription { get; set; }
    public InstanceDefinitionUpdateType UpdateType { get; set; } = InstanceDefinitionUpdateType.Static;
    public InstanceDefinitionLayerStyle LayerStyle { get; set; } = InstanceDefinitionLayerStyle.None;
    public bool SkipNestedLinkedDefinitions { get; set; }

    public bool PromptInsertionPoint { get; set; } = true;
    public Point3d InsertionPoint { get; set; } = Point3d.Origin;
    public bool PromptScale { get; set; }
    public bool UniformlyScale { get; set; } = true;
    public Vector3d Scale { get; set; } = new Vector3d(1, 1, 1);
    public bool PromptRotation { get; set; }
    /// <summary>Degrees about the world z axis.</summary>
    public double Rotation { get; set; }

    /// <summary>The file's block settings for a dropped file, starting from these options.</summary>
    public InsertInstanceCommandOptions Duplicate() => (InsertInstanceCommandOptions)MemberwiseClone();
  }
}
