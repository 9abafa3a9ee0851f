using Rhino;
using Rhino.DocObjects;
using Rhino.UI;

namespace Commands.ViewModels
{
  /// <summary>
  /// The Block Definition Properties dialog's model: the name, description and link of the block
  /// an insert makes (from a file), and how the block follows its file (embedded or linked, with the
  /// layer style of linked blocks). The choices stay in CommandArgs until OK.
  /// </summary>
  class BlockPropertiesViewModel : ViewModel
  {
    /// <param name="fromInsert">True when the insert run asks (the name may not be one of the document's blocks).</param>
    public BlockPropertiesViewModel(RhinoDoc doc, string blockName, InsertInstanceCommandOptions options, bool fromInsert)
    {
      Document = doc;
      CommandArgs = options;
      FromInsert = fromInsert;
      if (!string.IsNullOrEmpty(blockName))
        options.BlockName = blockName;
    }

    public RhinoDoc Document { get; }
    public InsertInstanceCommandOptions CommandArgs { get; }
    public bool FromInsert { get; }

    public string BlockName
    {
      get => CommandArgs.BlockName;
      set { CommandArgs.BlockName = value; RaisePropertyChanged(); }
    }

    public string BlockDescription
    {
      get => CommandArgs.BlockDescription;
      set { CommandArgs.BlockDescription = value; RaisePropertyChanged(); }
    }

    public string Url
    {
      get => CommandArgs.Url;
      set { CommandArgs.Url = value; RaisePropertyChanged(); }
    }

    public string UrlDescription
    {
      get => CommandArgs.UrlDescription;
      set { CommandArgs.UrlDescription = value; RaisePropertyChanged(); }
    }

    public InstanceDefinitionUpdateType UpdateType
    {
      get => CommandArgs.UpdateType;
      set { CommandArgs.UpdateType = value; RaisePropertyChanged(); RaisePropertyChanged(nameof(IsLinked)); }
    }

    /// <summary>The layer style and nested links apply to linked blocks only.</summary>
    public bool IsLinked => UpdateType == InstanceDefinitionUpdateType.Linked;

    public InstanceDefinitionLayerStyle LayerStyle
    {
      get => CommandArgs.LayerStyle;
      set { CommandArgs.LayerStyle = value; RaisePropertyChanged(); }
    }

    public bool SkipNestedLinkedDefinitions
    {
      get => CommandArgs.SkipNestedLinkedDefinitions;
      set { CommandArgs.SkipNestedLinkedDefinitions = value; RaisePropertyChanged(); }
    }

    /// <summary>Why the name cannot be taken; null when it can.</summary>
    public string NameError
    {
      get
      {
        var name = BlockName?.Trim();
        if (string.IsNullOrEmpty(name) || !ModelComponent.IsValidComponentName(name))
          return Localization.LocalizeString("The block name is not valid.", 1588);
        if (FromInsert && Document?.InstanceDefinitions.Find(name) != null)
          return string.Format(Localization.LocalizeString("A block named \"{0}\" already exists.", 1589), name);
        return null;
      }
    }

    /// <summary>OK closes the dialog only with a name the block can take.</summary>
    public override bool OkToClose(object parent)
    {
      var error = NameError;
      if (error == null)
        return true;
      Dialogs.ShowMessage(parent, error, Localization.LocalizeString("Block Definition Properties", 1590), ShowMessageButton.OK, ShowMessageIcon.Error);
      return false;
    }
  }
}
