using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Commands.Commands;
using Commands.UI;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.ViewModels
{
  /// <summary>
  /// The Insert dialog's model: the block to insert (a block of the document or a model file), how
  /// (block instance, objects, group), and where, at which scale and rotation, or whether to ask for
  /// them on the command line. ToInsertCommandArguments hands the choices to the host's insert run.
  /// </summary>
  class InsertCommandViewModel : ViewModel
  {
    readonly IList<InsertInstanceOptions> m_blocks;
    int m_block_index = -1;
    InsertCommandArguments.InsertAsMode m_insert_as;
    DisplayMode m_display_mode = DisplayMode.Wireframe;
    DefinedViewportProjection m_projection = DefinedViewportProjection.Perspective;

    public InsertCommandViewModel(RhinoDoc doc, InsertInstanceCommandOptions options, IntsertCommandDefaults defaults, bool droppingFileOnRhino)
    {
      Document = doc;
      CommandOptions = options;
      DroppingFileOnRhino = droppingFileOnRhino;
      m_insert_as = defaults.InsertAs;
      options.UpdateType = defaults.UpdateType;
      options.LayerStyle = defaults.LayerStyle;
      options.SkipNestedLinkedDefinitions = defaults.SkipNestedLinkedDefinitions;
      m_blocks = InsertInstanceOptions.FromDocument(doc);
      // The block of the last run (or the one InsertBlock names) is chosen again, else the first.
      var index = m_blocks.ToList().FindIndex(b => b.Id == IntsertCommandDefaults.BlockId);
      if (index < 0)
        index = m_blocks.ToList().FindIndex(b => string.Equals(b.Name, IntsertCommandDefaults.BlockName, StringComparison.OrdinalIgnoreCase));
      if (!droppingFileOnRhino)
        BlockListSelectedIndex = index >= 0 ? index : (m_blocks.Count > 0 ? 0 : -1);
    }

    public RhinoDoc Document { get; }
    public InsertInstanceCommandOptions CommandOptions { get; }
    public bool DroppingFileOnRhino { get; }
    public List<string> AttributeValues { get; } = new List<string>();

    #region block
    /// <summary>The document's blocks (InsertInstanceOptions).</summary>
    public IEnumerable<object> BlockList => m_blocks;

    public int BlockListSelectedIndex
    {
      get => m_block_index;
      set
      {
        if (value == m_block_index)
          return;
        m_block_index = value;
        var block = SelectedBlock?.InstanceDefinition;
        if (block != null)
        {
          // A block of the document, with its own description and link.
          CommandOptions.SourceArchive = null;
          CommandOptions.BlockName = block.Name;
        }
        RaisePropertyChanged(string.Empty);
      }
    }

    public InsertInstanceOptions SelectedBlock => m_block_index >= 0 && m_block_index < m_blocks.Count ? m_blocks[m_block_index] : null;

    /// <summary>The selected block of the document; null when a file is inserted.</summary>
    InstanceDefinition DocumentBlock => string.IsNullOrEmpty(SourceArchive) ? SelectedBlock?.InstanceDefinition : null;

    /// <summary>The block's name; naming a block of the document selects it.</summary>
    public string BlockName
    {
      get => CommandOptions.BlockName;
      set
      {
        CommandOptions.BlockName = value;
        var index = m_blocks.ToList().FindIndex(b => string.Equals(b.Name, value, StringComparison.OrdinalIgnoreCase));
        if (index >= 0 && string.IsNullOrEmpty(SourceArchive))
          BlockListSelectedIndex = index;
        RaisePropertyChanged();
      }
    }

    public string SourceArchive
    {
      get => CommandOptions.SourceArchive;
      set { CommandOptions.SourceArchive = value; RaisePropertyChanged(); RaisePropertyChanged(nameof(LinkDescription)); }
    }

    public string BlockDescription
    {
      get => DocumentBlock?.Description ?? CommandOptions.BlockDescription;
      set { CommandOptions.BlockDescription = value; RaisePropertyChanged(); }
    }

    /// <summary>A block of the document keeps its own description; a new one from a file may be given one.</summary>
    public bool BlockDescriptionIsReadOnly => DocumentBlock != null;

    public string Url
    {
      get => DocumentBlock?.Url ?? CommandOptions.Url;
      set { CommandOptions.Url = value; RaisePropertyChanged(); }
    }

    public string UrlDescription
    {
      get
      {
        var description = DocumentBlock?.UrlDescription ?? CommandOptions.UrlDescription;
        return string.IsNullOrWhiteSpace(description) ? Url : description;
      }
      set { CommandOptions.UrlDescription = value; RaisePropertyChanged(); }
    }

    /// <summary>Where the block comes from: empty for a block of the document, else the file and how it is kept.</summary>
    public string LinkDescription
    {
      get
      {
        var file = string.IsNullOrEmpty(SourceArchive) ? SelectedBlock?.InstanceDefinition?.SourceArchive : SourceArchive;
        if (string.IsNullOrEmpty(file))
          return string.Empty;
        return UpdateType == InstanceDefinitionUpdateType.Static
          ? string.Format(Localization.LocalizeString("Embedded from {0}", 1586), file)
          : string.Format(Localization.LocalizeString("Linked to {0}", 1587), file);
      }
    }

    public InstanceDefinitionUpdateType UpdateType
    {
      get => CommandOptions.UpdateType;
      set { CommandOptions.UpdateType = value; RaisePropertyChanged(); RaisePropertyChanged(nameof(LinkDescription)); }
    }

    public InstanceDefinitionLayerStyle LayerStyle
    {
      get => CommandOptions.LayerStyle;
      set { CommandOptions.LayerStyle = value; RaisePropertyChanged(); }
    }

    public bool SkipNestedLinkedDefinitions
    {
      get => CommandOptions.SkipNestedLinkedDefinitions;
      set { CommandOptions.SkipNestedLinkedDefinitions = value; RaisePropertyChanged(); }
    }

    public InsertCommandArguments.InsertAsMode InsertAs
    {
      get => m_insert_as;
      set => SetProperty(value, ref m_insert_as);
    }

    /// <summary>A file can be chosen unless the run inserts a dropped file.</summary>
    public bool ShowFileNameButton => !DroppingFileOnRhino;
    public bool EnableFileNameButton => !DroppingFileOnRhino;

    /// <summary>Chooses a model file to insert from; its name (without extension) becomes the block name.</summary>
    public void BrowseForFileButtonClick(object sender)
    {
      var file = RhinoGet.GetFileName(GetFileNameMode.OpenForInsert, SourceArchive ?? string.Empty, Localization.LocalizeString("Select File to Insert", 1582), sender);
      if (string.IsNullOrWhiteSpace(file))
        return;
      UseFile(file);
    }

    void UseFile(string file)
    {
      m_block_index = -1;
      CommandOptions.SourceArchive = file;
      CommandOptions.BlockName = Path.GetFileNameWithoutExtension(file);
      CommandOptions.BlockDescription = null;
      CommandOptions.Url = CommandOptions.UrlDescription = null;
      RaisePropertyChanged(string.Empty);
    }

    /// <summary>
    /// The block settings for a file dropped on the host window: a block named after the file,
    /// with this run's link settings. Null when the file cannot be inserted.
    /// </summary>
    public InsertInstanceCommandOptions DoFileDropped(string fileName)
    {
      if (string.IsNullOrWhiteSpace(fileName) || !File.Exists(fileName))
        return null;
      UseFile(fileName);
      return CommandOptions.Duplicate();
    }
    #endregion

    #region placement
    public bool PromptInsertionPoint
    {
      get => CommandOptions.PromptInsertionPoint;
      set { CommandOptions.PromptInsertionPoint = value; RaisePropertyChanged(); }
    }

    public double InsertionPointX { get => CommandOptions.InsertionPoint.X; set => SetPoint(new Point3d(value, InsertionPointY, InsertionPointZ)); }
    public double InsertionPointY { get => CommandOptions.InsertionPoint.Y; set => SetPoint(new Point3d(InsertionPointX, value, InsertionPointZ)); }
    public double InsertionPointZ { get => CommandOptions.InsertionPoint.Z; set => SetPoint(new Point3d(InsertionPointX, InsertionPointY, value)); }

    void SetPoint(Point3d point)
    {
      CommandOptions.InsertionPoint = point;
      RaisePropertyChanged(nameof(InsertionPointX));
      RaisePropertyChanged(nameof(InsertionPointY));
      RaisePropertyChanged(nameof(InsertionPointZ));
    }

    public bool PromptScale
    {
      get => CommandOptions.PromptScale;
      set { CommandOptions.PromptScale = value; RaisePropertyChanged(); RaisePropertyChanged(nameof(EnableScaleXControls)); RaisePropertyChanged(nameof(EnableScaleYZControls)); }
    }

    /// <summary>One scale for x, y and z: ScaleX sets all three.</summary>
    public bool UniformlyScale
    {
      get => CommandOptions.UniformlyScale;
      set
      {
        CommandOptions.UniformlyScale = value;
        if (value)
          ScaleX = ScaleX;
        RaisePropertyChanged();
        RaisePropertyChanged(nameof(EnableScaleYZControls));
      }
    }

    public double ScaleX
    {
      get => CommandOptions.Scale.X;
      set
      {
        var s = CommandOptions.Scale;
        CommandOptions.Scale = UniformlyScale ? new Vector3d(value, value, value) : new Vector3d(value, s.Y, s.Z);
        RaisePropertyChanged(nameof(ScaleX));
        RaisePropertyChanged(nameof(ScaleY));
        RaisePropertyChanged(nameof(ScaleZ));
      }
    }
    public double ScaleY { get => CommandOptions.Scale.Y; set { var s = CommandOptions.Scale; CommandOptions.Scale = new Vector3d(s.X, value, s.Z); RaisePropertyChanged(); } }
    public double ScaleZ { get => CommandOptions.Scale.Z; set { var s = CommandOptions.Scale; CommandOptions.Scale = new Vector3d(s.X, s.Y, value); RaisePropertyChanged(); } }

    public bool EnableScaleXControls => !PromptScale;
    public bool EnableScaleYZControls => !PromptScale && !UniformlyScale;

    public bool PromptRotation
    {
      get => CommandOptions.PromptRotation;
      set { CommandOptions.PromptRotation = value; RaisePropertyChanged(); RaisePropertyChanged(nameof(EnableRotationControls)); }
    }

    /// <summary>Degrees about the world z axis.</summary>
    public double Rotation
    {
      get => CommandOptions.Rotation;
      set { CommandOptions.Rotation = value; RaisePropertyChanged(); }
    }

    public bool EnableRotationControls => !PromptRotation;
    #endregion

    #region preview
    public DisplayMode PreviewDisplayMode
    {
      get => m_display_mode;
      set { if (SetProperty(value, ref m_display_mode)) RaisePropertyChanged(nameof(PreviewBitmap)); }
    }

    public DefinedViewportProjection PreviewProjection
    {
      get => m_projection;
      set { if (SetProperty(value, ref m_projection)) RaisePropertyChanged(nameof(PreviewBitmap)); }
    }

    /// <summary>The selected block drawn in the preview's projection and display mode; null for a file or no block.</summary>
    public Eto.Drawing.Image PreviewBitmap
    {
      get
      {
        return DocumentBlock?.CreatePreviewBitmap(PreviewProjection, PreviewDisplayMode, new System.Drawing.Size(125, 75))?.ToEto();
      }
    }
    #endregion

    /// <summary>The choices as the host's insert run reads them.</summary>
    public InsertCommandArguments ToInsertCommandArguments()
    {
      var args = new InsertCommandArguments();
      CommandOptions.CopyTo(args);
      args.DocumentId = Document.RuntimeSerialNumber;
      args.InsertAs = InsertAs;
      args.BlockName = BlockName ?? string.Empty;
      args.BlockId = DocumentBlock?.Id ?? Guid.Empty;
      args.BlockDescription = BlockDescription ?? string.Empty;
      args.Url = Url ?? string.Empty;
      args.UrlDescription = DocumentBlock?.UrlDescription ?? CommandOptions.UrlDescription ?? string.Empty;
      foreach (var value in AttributeValues)
        args.AddAttributeValue(value);
      return args;
    }
  }
}
