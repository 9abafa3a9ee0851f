/*
 * Builds the data for exporting block instances as rows of text. There are two checkable lists:
 * fixed block properties in enum order, and user-text keys gathered from the given instances and
 * every nested instance. GetHeader and the row builder walk both lists in the same order with the
 * same Selected filter, so each cell lines up with its column. Each instance produces its own row
 * and then, depth first, one row per nested instance. Only the properties list's selection is
 * saved to command settings, as one "1" or "0" per position.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Collections;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using Rhino.Resources;
using Rhino;

namespace Commands.Commands.ExportBlockAttributes
{
  class ExportBlockAttributesViewModel : ViewModel
  {
    /// <summary>
    /// Holds the check icon, loaded on first access to SelectedImage and shared by every grid item.
    /// </summary>
    private static Image g_selected_image;
    /// <summary>
    /// Declaration order sets the order of the property list, of the exported columns, and of the
    /// positions in the saved settings.
    /// </summary>
    public enum BlockProperty
    {
      Name,
      Description,
      Url,
      UrlDescription,
      Id,
      Layer,
      InsertPointX,
      InsertPointY,
      InsertPointZ,
      NestingLevel
    };

    /// <summary>
    /// The key under which the property selections are stored in the command's settings.
    /// </summary>
    private readonly string PersistentSettingKey = "BlockProperties";

    /// <summary>
    /// Fills the fixed property list first, then the user-text key list taken from the instances.
    /// </summary>
    public ExportBlockAttributesViewModel(RhinoDoc doc, IEnumerable<InstanceObject> instanceObjects)
    {
      Document = doc;
      CreateBlockPropertiesCollection();
      CreateBlockAttributesCollection(instanceObjects);
    }

    public RhinoDoc Document { get; private set; }

    /// <summary>
    /// True when at least one item in either list is selected. The value is computed on each read,
    /// so DefaultButtonEnabledChanged must be called after selections change for bindings to
    /// update.
    /// </summary>
    public bool DefaultButtonEnabled
    {
      get
      {
        foreach (BlockGridItem item in BlockPropertiesCollection)
        {
          if (item.Selected)
            return true;
        }
        foreach (BlockGridItem item in BlockAttributesCollection)
        {
          if (item.Selected)
            return true;
        }
        return false;
      }
    }

    public void DefaultButtonEnabledChanged()
    {
      RaisePropertyChanged("DefaultButtonEnabled");
    }

    public FilterCollection<BlockGridItem> BlockPropertiesCollection { get; private set; }
    public FilterCollection<BlockGridItem> BlockAttributesCollection { get; private set; }

    /// <summary>
    /// Returns the selected property labels followed by the selected user-text keys. This matches
    /// the cell order of each row. Row building skips property items whose Tag is null, so every
    /// property item needs a tag to keep the columns aligned.
    /// </summary>
    public string[] GetHeader()
    {
      List<string> header = new List<string>();

      foreach(BlockGridItem item in BlockPropertiesCollection)
      {
        if (item.Selected)
          header.Add(item.Name);
      }
      foreach(BlockGridItem item in BlockAttributesCollection)
      {
        if (item.Selected)
          header.Add(item.Name);
      }
      return header.ToArray();
    }

    /// <summary>
    /// Returns null for a null instance. Otherwise it starts the recursion with the identity
    /// transform at nesting level 1 and returns all rows, parent first.
    /// </summary>
    public List<string[]> GetBlockAttributes(InstanceObject instanceObj)
    {
      if (instanceObj == null) return null;

      List<string[]> attributeList = new List<string[]>();
      Transform xform = Transform.Identity;
      DoGetBlockAttributes(instanceObj, xform, attributeList, 1);

      return attributeList;
    }

    private void DoGetBlockAttributes(InstanceObject instanceObj, Transform xform, List<string[]> attributeList, int level)
    {
      if (instanceObj == null || attributeList == null) return;
      // Stops below 99 levels of nesting, so at most 99 rows come from one chain of nested blocks.
      if (level > 99) return;

      InstanceDefinition instanceDefinition = instanceObj.InstanceDefinition;
      if (instanceDefinition == null) return;

      List<string> attributes = new List<string>();
      Point3d insertionPoint = instanceObj.InsertionPoint;
      // For nested instances, xform is the product of the transforms Explode returned along the
      // path. Applying it to the insertion point gives coordinates in the top-level instance's
      // space.
      if (!xform.IsIdentity)
        insertionPoint.Transform(xform);
      foreach (BlockGridItem item in BlockPropertiesCollection)
      {
        if (item.Selected && item.Tag != null)
        {
          BlockProperty prop = (BlockProperty)item.Tag;
          switch(prop)
          {
            case BlockProperty.Name:
                attributes.Add(instanceDefinition.Name);
                break;
            case BlockProperty.Description:
                string desc = instanceDefinition.Description;
                // Null or empty text becomes an empty string, so every selected column still
                // yields exactly one cell.
                attributes.Add(string.IsNullOrEmpty(desc) ? string.Empty : desc);
                break;
            case BlockProperty.Url:
                string url = instanceDefinition.Url;
                attributes.Add(string.IsNullOrEmpty(url) ? string.Empty : url);
                break;
            case BlockProperty.UrlDescription:
                string urldesc = instanceDefinition.UrlDescription;
                attributes.Add(string.IsNullOrEmpty(urldesc) ? string.Empty : urldesc);
                break;
            case BlockProperty.Id:
                attributes.Add(instanceObj.Id.ToString());
                break;
            case BlockProperty.Layer:
                // The layer comes from this instance's own attributes; an unknown index gives an
                // empty cell.
                Layer layer = Document.Layers.FindIndex(instanceObj.Attributes.LayerIndex);
                attributes.Add(null==layer ? string.Empty : layer.FullPath);
                break;
            case BlockProperty.InsertPointX:
              attributes.Add(FormatDouble(insertionPoint.X));
              break;
            case BlockProperty.InsertPointY:
              attributes.Add(FormatDouble(insertionPoint.Y));
              break;
            case BlockProperty.InsertPointZ:
              attributes.Add(FormatDouble(insertionPoint.Z));
              break;
            case BlockProperty.NestingLevel:
              // Level 1 marks an instance from the input, 2 an instance directly inside its
              // definition, and so on.
              attributes.Add(level.ToString());
              break;
          }
        }
      }
      foreach (BlockGridItem item in BlockAttributesCollection)
      {
        if (item.Selected)
        {
          // Looks up the user string by the item's key and trims it. A missing or blank value
          // gives an empty cell.
          string attributeValue = instanceObj.Attributes.GetUserString(item.Name);
          if (!string.IsNullOrEmpty(attributeValue))
            attributeValue = attributeValue.Trim();
          if (string.IsNullOrEmpty(attributeValue))
            attributes.Add(string.Empty);
          else if (attributeValue.Contains("%<") && attributeValue.Contains(">%"))
          {
            string expandedString = RhinoApp.ParseTextField(attributeValue, instanceObj, null);
            if (string.IsNullOrEmpty(expandedString))
              attributes.Add(string.Empty);
            else
              attributes.Add(expandedString);
          }
          else
          {
            attributes.Add(attributeValue);
          }
        }
      }

      // The row is added before the children are visited, so a parent row always comes before its
      // nested rows.
      attributeList.Add(attributes.ToArray());

      RhinoObject[] pieces;
      ObjectAttributes[] objectAttributes;
      Transform[] transforms;
      // pieces and transforms are parallel arrays; entry i of transforms belongs to piece i.
      instanceObj.Explode(false, out pieces, out objectAttributes, out transforms);
      for (int i = 0; i < pieces.Length; i++)
      {
        RhinoObject piece = pieces[i];
        if (piece == null) continue;
        InstanceObject childInstance = piece as InstanceObject;
        if (childInstance == null) continue;
        // Composes the parent's accumulated transform with this child's transform before going one
        // level deeper.
        DoGetBlockAttributes(childInstance, xform*transforms[i], attributeList, level+1);
      }
    }

    /// <summary>
    /// Guarantees a decimal point so whole numbers read as coordinates, for example 5 becomes
    /// "5.0"; a formatted number without '.' or the current decimal separator gets ".0" appended.
    /// </summary>
    static private string FormatDouble(double d)
    {
      string s = Localization.FormatNumber(d);
      if( s.IndexOf('.') == -1 && s.IndexOf(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, StringComparison.Ordinal) == -1 )
        s += ".0";
      return s;
    }



    /// <summary>
    /// Adds one selected item per enum value, tagged with that value. If the collection already
    /// exists, items are appended to it.
    /// </summary>
    void CreateBlockPropertiesCollection()
    {
      if (BlockPropertiesCollection == null)
        BlockPropertiesCollection = new FilterCollection<BlockGridItem>();

      BlockProperty[] properties = (BlockProperty[])Enum.GetValues(typeof(BlockProperty));
      foreach (BlockProperty property in properties)
      {
        BlockGridItem item = new BlockGridItem { Name = BlockPropertyLabel(property), ToolTip = BlockPropertyToolTip(property), Selected = true, Tag = property };
        BlockPropertiesCollection.Add(item);
      }
    }

    void CreateBlockAttributesCollection(IEnumerable<InstanceObject> instanceObjects)
    {
      if (BlockAttributesCollection == null)
        BlockAttributesCollection = new FilterCollection<BlockGridItem>();

      // The sorted set removes duplicate keys and orders them. For example, keys {Part, Cost} from
      // one instance and {Cost} from another give the columns Cost, Part.
      SortedSet<string> fieldNames = new SortedSet<string>();
      foreach (InstanceObject inst in instanceObjects)
      {
        DoCreateBlockAttributesCollection(inst, fieldNames, 1);
      }

      foreach (string fieldName in fieldNames)
      {
        // This key is skipped, so it never becomes a column.
        if (fieldName == "$block-instance-original-object-id$")
          continue;
        var item = new BlockGridItem { Name = fieldName, Selected = true };
        BlockAttributesCollection.Add(item);
      }
    }

    /// <summary>
    /// Uses the same Explode recursion and the same 99-level cap as the row builder, so the key
    /// list covers every instance a row can come from.
    /// </summary>
    void DoCreateBlockAttributesCollection(InstanceObject instanceObj, SortedSet<string> fields, int level)
    {
      if (instanceObj == null || fields == null) return;
      if (level > 99) return;
      var udt = instanceObj.Attributes.GetUserStrings();
      if (udt != null && udt.Count > 0)
      {
        foreach (string key in udt.AllKeys)
        {
          fields.Add(key);
        }
      }

      RhinoObject[] pieces;
      ObjectAttributes[] attributes;
      Transform[] transforms;
      instanceObj.Explode(false, out pieces, out attributes, out transforms);
      foreach (RhinoObject piece in pieces)
      {
        InstanceObject childInstance = piece as InstanceObject;
        if (childInstance != null)
          DoCreateBlockAttributesCollection(childInstance, fields, level+1);
      }
    }

    /// <summary>
    /// Restores selections only when the saved list has exactly one entry per property; otherwise
    /// every property stays selected. A stored "0" gives false and any other integer gives true.
    /// DefaultButtonEnabledChanged is raised in every case.
    /// </summary>
    public void GetPersistentSettings(Rhino.Commands.Command command)
    {
      if (command == null)
        return;

      int len = BlockPropertiesCollection.Count;
      if (command.Settings.TryGetStringList(PersistentSettingKey, out var settings))
      {
        if (settings.Length == len)
        {
          for (int i = 0; i < len; i++)
          {
            bool shouldExport = Convert.ToBoolean(Int32.Parse(settings[i]));
            BlockPropertiesCollection[i].Selected = shouldExport;
          }
        }
      }
      DefaultButtonEnabledChanged();
    }

    /// <summary>
    /// Saves one "1" or "0" per property in list order; selections in the user-text list are not
    /// saved.
    /// </summary>
    public void SetPersistentSettings(Rhino.Commands.Command command)
    {
      if (command == null)
        return;

      string[] array = BlockPropertiesCollection.Select(x =>
      {
        return x.Selected ? "1" : "0";
      }
      ).ToArray();
      command.Settings.SetStringList(PersistentSettingKey, array);
    }
    /// <summary>
    /// Returns the localized column label for a property, or null for a value outside the enum.
    /// </summary>
    public static string BlockPropertyLabel(BlockProperty property)
    {
      switch(property)
      {
        case BlockProperty.Name:
          return Localization.LocalizeString("Name", 2750);
        case BlockProperty.Description:
          return Localization.LocalizeString("Description", 2751);
        case BlockProperty.Url:
          return Localization.LocalizeString("URL", 2752);
        case BlockProperty.UrlDescription:
          return Localization.LocalizeString("URL Description", 2753);
        case BlockProperty.Id:
          return Localization.LocalizeString("Id", 2754);
        case BlockProperty.Layer:
          return Localization.LocalizeString("Layer", 2755);
        case BlockProperty.InsertPointX:
          return Localization.LocalizeString("Insert Point X", 2756);
        case BlockProperty.InsertPointY:
          return Localization.LocalizeString("Insert Point Y", 2757);
        case BlockProperty.InsertPointZ:
          return Localization.LocalizeString("Insert Point Z", 2758);
        case BlockProperty.NestingLevel:
          return Localization.LocalizeString("Nesting Level", 2759);
      }
      return null;
    }

    /// <summary>
    /// Returns the localized grid tooltip for a property, or null for a value outside the enum.
    /// </summary>
    public static string BlockPropertyToolTip(BlockProperty property)
    {
      switch (property)
      {
        case BlockProperty.Name:
          return Localization.LocalizeString("Block definition name", 2760);
        case BlockProperty.Description:
          return Localization.LocalizeString("Block definition description", 2761);
        case BlockProperty.Url:
          return Localization.LocalizeString("Block definition URL or hyperlink", 2762);
        case BlockProperty.UrlDescription:
          return Localization.LocalizeString("Block definition URL or hyperlink description", 2763);
        case BlockProperty.Id:
          return Localization.LocalizeString("Block instance id", 2764);
        case BlockProperty.Layer:
          return Localization.LocalizeString("Block instance insertion layer", 2765);
        case BlockProperty.InsertPointX:
          return Localization.LocalizeString("X coordinate of block instance insertion point", 2766);
        case BlockProperty.InsertPointY:
          return Localization.LocalizeString("Y coordinate of block instance insertion point", 2767);
        case BlockProperty.InsertPointZ:
          return Localization.LocalizeString("Z coordinate of block instance insertion point", 2768);
        case BlockProperty.NestingLevel:
          return Localization.LocalizeString("Block instance nesting level", 2769);
      }
      return null;
    }

    public static Image SelectedImage
    {
      get
      {
        if (g_selected_image == null)
          g_selected_image = GetImageAsset(ResourceIds.CheckSvg);
        return g_selected_image;
      }
    }
    /// <summary>
    /// Requests the icon at 16 × 16 from the Eto icon assets.
    /// </summary>
    private static Image GetImageAsset(string resourcId)
    {
      return Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(resourcId, new Eto.Drawing.Size(16, 16));
    }
  }

  /// <summary>
  /// One row in either list. Tag holds a BlockProperty for property items and stays null for
  /// user-text items. SelectedImage shows the shared check icon only while Selected is true.
  /// </summary>
  class BlockGridItem : ViewModel
  {
    public string Name { get; set; }
    public string ToolTip { get; set; }
    public bool Selected { get; set; }
    public Image SelectedImage
    {
      get
      {
        if (!Selected)
          return null;
        else
          return ExportBlockAttributesViewModel.SelectedImage;
      }
    }
    public object Tag { get; set; }
  }
}
