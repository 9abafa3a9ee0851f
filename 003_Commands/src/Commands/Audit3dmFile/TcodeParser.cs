/*
 * Translates the numeric type codes defined as `uint` constants on File3dmTypeCodes into the forms
 * an audit of a 3dm file needs: the constant's name, a localized display title and a
 * ModelComponentType. Two dictionaries, each built lazily by reflection on first use, map names to
 * values and values back to names. Two switch statements map a value to a title or a component
 * type. Public name lists mark which codes count as matchable, grouped as tables, records,
 * properties, settings and a separate V1 set. The lists hold names rather than values, so a caller
 * passes each entry through TryParse before comparing it with a code read from a file.
 */
using System.Collections.Generic;
using System.Linq;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.UI;

namespace Commands.Commands.Audit3dmFile
{
  public static class TcodeParser
  {
    /// <summary>
    /// Given the name of a TCODE constant in Rhino.FileIO.File3dmTypeCodes, parse the value
    /// of the type code it refers to.
    /// </summary>
    public static bool TryParse(string tcodeName, out uint result)
    {
      // Lookup is exact and case-sensitive, because the dictionary uses the default string
      // comparer. For example, "TCODE_LAYER_TABLE" finds the constant's value, while
      // "tcode_layer_table" returns false with result set to 0. A null name makes
      // Dictionary.TryGetValue throw ArgumentNullException rather than return false. The first
      // call of this method builds the whole name table.
      return m_tcodeNameToValue.Value.TryGetValue(tcodeName, out result);
    }

    /// <summary>
    /// This is an extension method, so a caller can write `code.ToTcodeString()`. It is the inverse
    /// of TryParse, so a name parsed by TryParse and passed back here comes out unchanged.
    /// </summary>
    public static string ToTcodeString(this uint tcode)
    {
      // The return value of TryGetValue is ignored on purpose. On a miss, the out variable is set
      // to default(string), so an unknown code yields null. That differs from TitleForTcode, which
      // returns an empty string for a code it does not know.
      m_tcodeValueToName.Value.TryGetValue(tcode, out var tcodeName);
      return tcodeName;
    }

    /// <summary>
    /// Picks a ModelComponentType by matching the code against fixed groups of constants, where
    /// table, record and related entity codes share one result. For example, the value parsed from
    /// "TCODE_LAYER_RECORD" falls into the layer group and returns ModelComponentType.Layer. Any
    /// code not listed, including TCODE_PROPERTIES_TABLE and TCODE_SETTINGS_TABLE, reaches the
    /// default branch and gets Unset.
    /// </summary>
    public static ModelComponentType ModelComponentTypeForTcode(uint tcode)
    {
      // These mappings were done somewhat by hand, they are not perfect, and may not be valid in all cases.
      // It's mostly for convenience in this auditing tool and not meant to be a general solution.
      switch (tcode)
      {
        // Images
        case File3dmTypeCodes.TCODE_BITMAP_TABLE:
        // The two preview-image property codes are grouped with the bitmap table and record, so an
        // embedded preview reports as an Image component too.
        case File3dmTypeCodes.TCODE_PROPERTIES_PREVIEWIMAGE:
        case File3dmTypeCodes.TCODE_PROPERTIES_COMPRESSED_PREVIEWIMAGE:
        case File3dmTypeCodes.TCODE_BITMAP_RECORD:
          return ModelComponentType.Image;

        // Annotation styles
        case File3dmTypeCodes.TCODE_LINEAR_DIMENSION:
        // Dimension entity codes are folded in with the dimension style table and record here,
        // while TitleForTcode gives each of them its own title.
        case File3dmTypeCodes.TCODE_ANGULAR_DIMENSION:
        case File3dmTypeCodes.TCODE_RADIAL_DIMENSION:
        case File3dmTypeCodes.TCODE_DIMSTYLE_TABLE:
        case File3dmTypeCodes.TCODE_DIMSTYLE_RECORD:
          return ModelComponentType.DimStyle;

        // Fonts
        case File3dmTypeCodes.TCODE_FONT_TABLE:
        case File3dmTypeCodes.TCODE_FONT_RECORD:
          // Font codes return Unset, the same result as the default branch. A caller therefore
          // cannot tell a font chunk from an unrecognized code by this result alone and needs
          // TitleForTcode or the code itself to separate them.
          return ModelComponentType.Unset;

        // Groups
        case File3dmTypeCodes.TCODE_GROUP_TABLE:
        case File3dmTypeCodes.TCODE_GROUP_RECORD:
          return ModelComponentType.Group;

        // Hatch patterns
        case File3dmTypeCodes.TCODE_HATCHPATTERN_TABLE:
        case File3dmTypeCodes.TCODE_HATCHPATTERN_RECORD:
          return ModelComponentType.HatchPattern;

        // History
        case File3dmTypeCodes.TCODE_HISTORYRECORD_TABLE:
        case File3dmTypeCodes.TCODE_HISTORYRECORD_RECORD:
          return ModelComponentType.HistoryRecord;

        // Blocks
        case File3dmTypeCodes.TCODE_INSTANCE_DEFINITION_TABLE:
        case File3dmTypeCodes.TCODE_INSTANCE_DEFINITION_RECORD:
          return ModelComponentType.InstanceDefinition;

        // Layers
        case File3dmTypeCodes.TCODE_LAYER:
        // TCODE_LAYER sits beside the layer table and record codes. Layer is also returned further
        // down for the obsolete layer set codes, so three different groups share this component
        // type.
        case File3dmTypeCodes.TCODE_LAYER_TABLE:
        case File3dmTypeCodes.TCODE_LAYER_RECORD:
          return ModelComponentType.Layer;

        // Lights
        case File3dmTypeCodes.TCODE_LIGHT_TABLE:
        case File3dmTypeCodes.TCODE_LIGHT_RECORD:
          return ModelComponentType.RenderLight;

        // Linetypes
        case File3dmTypeCodes.TCODE_LINETYPE_TABLE:
        case File3dmTypeCodes.TCODE_LINETYPE_RECORD:
          return ModelComponentType.LinePattern;

        // Markup
        case File3dmTypeCodes.TCODE_MARKUP_TABLE:
        case File3dmTypeCodes.TCODE_MARKUP_RECORD:
          return ModelComponentType.Markup;

        // Materials
        case File3dmTypeCodes.TCODE_MATERIAL_TABLE:
        case File3dmTypeCodes.TCODE_MATERIAL_RECORD:
          return ModelComponentType.RenderMaterial;

        // Objects
        case File3dmTypeCodes.TCODE_OBJECT_TABLE:
        case File3dmTypeCodes.TCODE_OBJECT_RECORD:
          return ModelComponentType.ModelGeometry;

        // Layout groups
        case File3dmTypeCodes.TCODE_PAGEVIEWGROUP_TABLE:
        case File3dmTypeCodes.TCODE_PAGEVIEWGROUP_RECORD:
          return ModelComponentType.PageViewGroup;

        // Legacy geometry objects
        case File3dmTypeCodes.TCODE_RHINOIO_OBJECT_NURBS_CURVE:
        // These RHINOIO object codes give ModelGeometry, the same result as the object table and
        // record codes, so the current and older forms of geometry chunks land in one category.
        case File3dmTypeCodes.TCODE_RHINOIO_OBJECT_NURBS_SURFACE:
        case File3dmTypeCodes.TCODE_RHINOIO_OBJECT_BREP:
        case File3dmTypeCodes.TCODE_RHINOIO_OBJECT_DATA:
        case File3dmTypeCodes.TCODE_RHINOIO_OBJECT_END:
          return ModelComponentType.ModelGeometry;

        // LayerSets (obsolete)
        case File3dmTypeCodes.TCODE_OBSOLETE_LAYERSET_TABLE:
        // The obsolete layer set table and record report as Layer rather than getting a category
        // of their own.
        case File3dmTypeCodes.TCODE_OBSOLETE_LAYERSET_RECORD:
          return ModelComponentType.Layer;

        // Section styles
        case File3dmTypeCodes.TCODE_SECTION_STYLE_TABLE:
        case File3dmTypeCodes.TCODE_SECTION_STYLE_RECORD:
          return ModelComponentType.SectionStyle;

        // Texture mappings
        case File3dmTypeCodes.TCODE_TEXTURE_MAPPING_TABLE:
        case File3dmTypeCodes.TCODE_TEXTURE_MAPPING_RECORD:
          return ModelComponentType.TextureMapping;

        // User data
        case File3dmTypeCodes.TCODE_USER_TABLE:
        // User data tables and records are not tied to one component kind, so they map to Mixed.
        case File3dmTypeCodes.TCODE_USER_RECORD:
          return ModelComponentType.Mixed;

        // Views
        case File3dmTypeCodes.TCODE_VIEW_RECORD:
          // This explicit case returns the same Unset as the default branch. Removing it would not
          // change the result.
          return ModelComponentType.Unset;

        // Every code not matched above, including codes that have no File3dmTypeCodes constant at
        // all, ends up here.
        default:
          return ModelComponentType.Unset;
      }
    }



    /// <summary>
    /// Each title is an expression-bodied property, so LocalizeString runs on every read and not
    /// once at type load. The text therefore follows the language active at the moment a title is
    /// asked for. The number passed beside each English string is part of the localization call and
    /// is kept exactly as given.
    /// </summary>
    static string RevisionHistoryTitle => Localization.LocalizeString("Revision History", 3536 );
    static string NotesTitle => Localization.LocalizeString("Notes", 3537);
    static string PreviewImageTitle => Localization.LocalizeString("Preview Image", 3538);
    static string ApplicationTitle => Localization.LocalizeString("Application", 3539);
    static string PluginListTitle => Localization.LocalizeString("Plugin List", 3540);
    static string UnitsTolsTitle => Localization.LocalizeString("Units and Tolerances Settings", 3541);
    static string RenderMeshSettingsTitle => Localization.LocalizeString("Render Mesh Settings", 3542);
    static string AnalysisMeshTitle => Localization.LocalizeString("Analysis Mesh Settings", 3543);
    static string AnnotationSettingsTitle => Localization.LocalizeString("Annotation Settings", 3544);
    static string NamedCPlaneSettingsTitle => Localization.LocalizeString("Named CPlanes Settings", 3545);
    static string NamedViewSettingsTitle => Localization.LocalizeString("Named Views Settings", 3546);
    static string ViewListTitle => Localization.LocalizeString("View List", 3547);
    static string CurrentMaterialIndexTitle => Localization.LocalizeString("Current Material Settings", 3548);
    static string CurrentColorIndexTitle => Localization.LocalizeString("Current Color Settings", 3549);
    static string RenderSettingsTitle => Localization.LocalizeString("Render Settings", 3550);
    static string GridDefaultsSettingsTitle => Localization.LocalizeString("Grid Defaults", 3551);
    static string AttributesTitle => Localization.LocalizeString("Attributes", 3552);
    static string PropertiesTableTitle => Localization.LocalizeString("Properties Table", 3553);
    static string SettingsTableTitle => Localization.LocalizeString("Settings Table", 3554);
    static string EmbeddedImageTableTitle => Localization.LocalizeString("Embedded image Table", 3555);
    static string TextureMappingTableTitle => Localization.LocalizeString("Texture Mapping Table", 3556);
    static string MaterialsTableTitle => Localization.LocalizeString("Materials Table (Legacy)", 3843);
    static string LinetypeTableTitle => Localization.LocalizeString("Linetype Table", 3558);
    static string LayerTableTitle => Localization.LocalizeString("Layer Table", 3559);
    static string GroupTableTitle => Localization.LocalizeString("Group Table", 3560);
    static string FontTableTitle => Localization.LocalizeString("Font Table", 3561);
    static string DimStyleTableTitle => Localization.LocalizeString("Annotation Style Table", 3562);
    static string LightTableTitle => Localization.LocalizeString("Light Table", 3563);
    static string HatchPatternTableTitle => Localization.LocalizeString("HatchPattern Table", 3564);
    static string SectionStyleTableTitle => Localization.LocalizeString("Section Style Table", 3565);
    static string MarkupTableTitle => Localization.LocalizeString("Markup Table", 3566);
    static string InstanceDefinitionTableTitle => Localization.LocalizeString("Block Definition Table", 3567);
    static string ObjectTableTitle => Localization.LocalizeString("Object Table", 3568);
    static string HistoryRecordTableTitle => Localization.LocalizeString("History Record Table", 3569);
    static string ModelUserDataTableTitle => Localization.LocalizeString("Model User Data Table", 3570);
    static string ObsoleteLayerSetTableTitle => Localization.LocalizeString("Layer Set Table (Obsolete)", 3571);
    static string LayoutGroupTableTitle => Localization.LocalizeString("Layout Group Table", 1495);
    static string EmbeddedImageTitle => Localization.LocalizeString("Embedded image", 3572);
    static string TextureMappingTitle => Localization.LocalizeString("Texture Map", 3573);
    static string MaterialTitle => Localization.LocalizeString("Material", 3574);
    static string LinetypeTitle => Localization.LocalizeString("Linetype", 3575);
    static string LayerTitle => Localization.LocalizeString("Layer", 3576);
    static string GroupTitle => Localization.LocalizeString("Group", 3577);
    static string FontTitle => Localization.LocalizeString("Font", 3578);
    static string DimStyleTitle => Localization.LocalizeString("Dim Style", 3579);
    static string LightTitle => Localization.LocalizeString("Light", 3580);
    static string HatchPatternTitle => Localization.LocalizeString("Hatch Pattern", 3581);
    static string SectionStyleTitle => Localization.LocalizeString("Section Style", 3582);
    static string MarkupTitle => Localization.LocalizeString("Markup", 3583);
    static string InstanceDefinitionTitle => Localization.LocalizeString("Block Definition", 3584);
    static string ObjectTitle => Localization.LocalizeString("Object", 3585);
    static string HistoryRecordTitle => Localization.LocalizeString("History Record", 3586);
    static string ModelUserDataTitle => Localization.LocalizeString("Model User Data", 3587);
    static string ViewTitle => Localization.LocalizeString("View", 3588);
    static string ObsoleteLayerSetTitle => Localization.LocalizeString("LayerSet (Obsolete)", 3589);
    static string MeshTitle => Localization.LocalizeString("Mesh", 3590);
    static string DimRadialTitle => Localization.LocalizeString("Dim Radial", 3591);
    static string DimLinearTitle => Localization.LocalizeString("Dim Linear", 3592);
    static string DimOrdinateTitle => Localization.LocalizeString("Dim Ordinate", 3593);
    static string PointTitle => Localization.LocalizeString("Point", 3594);
    static string TextTitle => Localization.LocalizeString("Text", 3595);
    static string BRepTitle => Localization.LocalizeString("BRep", 3596);
    static string NurbsCurveTitle => Localization.LocalizeString("NURBS Curve", 3597);
    static string NamedViewTitle => Localization.LocalizeString("Named View", 3598);
    static string ViewportTitle => Localization.LocalizeString("Viewport", 3599);
    static string LegacyFaceTitle => Localization.LocalizeString("Legacy Face", 3600);
    static string LegacyCurveTitle => Localization.LocalizeString("Legacy Curve", 3601);
    static string LayoutGroupRecordTitle => Localization.LocalizeString("Layout Group", 1497);

    /// <summary>
    /// Returns a localized, human-readable label for a code. Several codes can share one label, and
    /// anything unlisted gets "". Every name in MatchableTcodes (57 in all, made up of 20 tables,
    /// 19 records, 5 properties and 13 settings) has its own case here. Because of that, any code a
    /// caller matches from that list gets a case here and a title from the localized properties
    /// above.
    /// </summary>
    public static string TitleForTcode(uint tcode)
    {
      switch (tcode)
      {
        // The first block covers chunks inside the properties and settings sections. Where an
        // older standalone code carries the same kind of data, it shares the case and returns the
        // same title.
        case File3dmTypeCodes.TCODE_PROPERTIES_REVISIONHISTORY: return RevisionHistoryTitle;
        // TCODE_PROPERTIES_NOTES and the plain TCODE_NOTES code both read as Notes.
        case File3dmTypeCodes.TCODE_PROPERTIES_NOTES:
        case File3dmTypeCodes.TCODE_NOTES:
          return NotesTitle;
        case File3dmTypeCodes.TCODE_PROPERTIES_PREVIEWIMAGE:
        case File3dmTypeCodes.TCODE_PROPERTIES_COMPRESSED_PREVIEWIMAGE:
        // Three codes, the uncompressed preview, the compressed preview and TCODE_BITMAPPREVIEW,
        // all resolve to the Preview Image title.
        case File3dmTypeCodes.TCODE_BITMAPPREVIEW:
          return PreviewImageTitle;
        case File3dmTypeCodes.TCODE_PROPERTIES_APPLICATION: return ApplicationTitle;
        case File3dmTypeCodes.TCODE_SETTINGS_PLUGINLIST: return PluginListTitle;
        case File3dmTypeCodes.TCODE_SETTINGS_UNITSANDTOLS:
        case File3dmTypeCodes.TCODE_UNIT_AND_TOLERANCES:
          return UnitsTolsTitle;
        case File3dmTypeCodes.TCODE_SETTINGS_RENDERMESH: return RenderMeshSettingsTitle;
        case File3dmTypeCodes.TCODE_SETTINGS_ANALYSISMESH: return AnalysisMeshTitle;
        case File3dmTypeCodes.TCODE_SETTINGS_ANNOTATION:
        case File3dmTypeCodes.TCODE_ANNOTATION_SETTINGS:
          return AnnotationSettingsTitle;
        case File3dmTypeCodes.TCODE_SETTINGS_NAMED_CPLANE_LIST: return NamedCPlaneSettingsTitle;
        case File3dmTypeCodes.TCODE_SETTINGS_NAMED_VIEW_LIST: return NamedViewSettingsTitle;
        case File3dmTypeCodes.TCODE_SETTINGS_VIEW_LIST: return ViewListTitle;
        case File3dmTypeCodes.TCODE_SETTINGS_CURRENT_MATERIAL_INDEX: return CurrentMaterialIndexTitle;
        case File3dmTypeCodes.TCODE_SETTINGS_CURRENT_COLOR: return CurrentColorIndexTitle;
        case File3dmTypeCodes.TCODE_SETTINGS_RENDER: return RenderSettingsTitle;
        case File3dmTypeCodes.TCODE_SETTINGS_GRID_DEFAULTS: return GridDefaultsSettingsTitle;
        case File3dmTypeCodes.TCODE_SETTINGS_ATTRIBUTES:
          return AttributesTitle;

        // Table codes get titles ending in "Table". The record codes below return the singular
        // name for one entry of that table. For example, the group table code gives "Group Table"
        // and the group record code gives "Group".
        case File3dmTypeCodes.TCODE_PROPERTIES_TABLE: return PropertiesTableTitle;
        case File3dmTypeCodes.TCODE_SETTINGS_TABLE: return SettingsTableTitle;
        case File3dmTypeCodes.TCODE_BITMAP_TABLE: return EmbeddedImageTableTitle;
        case File3dmTypeCodes.TCODE_TEXTURE_MAPPING_TABLE: return TextureMappingTableTitle;
        case File3dmTypeCodes.TCODE_MATERIAL_TABLE: return MaterialsTableTitle;
        case File3dmTypeCodes.TCODE_LINETYPE_TABLE: return LinetypeTableTitle;
        case File3dmTypeCodes.TCODE_LAYER_TABLE: return LayerTableTitle;
        case File3dmTypeCodes.TCODE_GROUP_TABLE: return GroupTableTitle;
        case File3dmTypeCodes.TCODE_FONT_TABLE: return FontTableTitle;
        case File3dmTypeCodes.TCODE_DIMSTYLE_TABLE: return DimStyleTableTitle;
        case File3dmTypeCodes.TCODE_LIGHT_TABLE: return LightTableTitle;
        case File3dmTypeCodes.TCODE_HATCHPATTERN_TABLE: return HatchPatternTableTitle;
        case File3dmTypeCodes.TCODE_SECTION_STYLE_TABLE: return SectionStyleTableTitle;
        case File3dmTypeCodes.TCODE_MARKUP_TABLE: return MarkupTableTitle;
        case File3dmTypeCodes.TCODE_INSTANCE_DEFINITION_TABLE: return InstanceDefinitionTableTitle;
        case File3dmTypeCodes.TCODE_OBJECT_TABLE: return ObjectTableTitle;
        case File3dmTypeCodes.TCODE_HISTORYRECORD_TABLE: return HistoryRecordTableTitle;
        case File3dmTypeCodes.TCODE_USER_TABLE: return ModelUserDataTableTitle;
        case File3dmTypeCodes.TCODE_OBSOLETE_LAYERSET_TABLE: return ObsoleteLayerSetTableTitle;
        case File3dmTypeCodes.TCODE_PAGEVIEWGROUP_TABLE: return LayoutGroupTableTitle;

        // Record-level codes each return the singular title matching their table.
        case File3dmTypeCodes.TCODE_BITMAP_RECORD: return EmbeddedImageTitle;
        case File3dmTypeCodes.TCODE_TEXTURE_MAPPING_RECORD: return TextureMappingTitle;
        case File3dmTypeCodes.TCODE_MATERIAL_RECORD: return MaterialTitle;
        case File3dmTypeCodes.TCODE_LINETYPE_RECORD: return LinetypeTitle;
        // Five layer codes share the Layer title: the record code, TCODE_LAYER and the three
        // TCODE_LAYER_OBSELETE_n codes.
        case File3dmTypeCodes.TCODE_LAYER_RECORD:
        case File3dmTypeCodes.TCODE_LAYER:
        case File3dmTypeCodes.TCODE_LAYER_OBSELETE_1:
        case File3dmTypeCodes.TCODE_LAYER_OBSELETE_2:
        case File3dmTypeCodes.TCODE_LAYER_OBSELETE_3:
          return LayerTitle;
        case File3dmTypeCodes.TCODE_GROUP_RECORD: return GroupTitle;
        case File3dmTypeCodes.TCODE_FONT_RECORD: return FontTitle;
        case File3dmTypeCodes.TCODE_DIMSTYLE_RECORD: return DimStyleTitle;
        case File3dmTypeCodes.TCODE_LIGHT_RECORD:
        // The spotlight entity code is labelled as a Light, the same as a light table record.
        case File3dmTypeCodes.TCODE_RH_SPOTLIGHT:
          return LightTitle;
        case File3dmTypeCodes.TCODE_HATCHPATTERN_RECORD: return HatchPatternTitle;
        case File3dmTypeCodes.TCODE_SECTION_STYLE_RECORD: return SectionStyleTitle;
        case File3dmTypeCodes.TCODE_MARKUP_RECORD: return MarkupTitle;
        case File3dmTypeCodes.TCODE_INSTANCE_DEFINITION_RECORD: return InstanceDefinitionTitle;
        case File3dmTypeCodes.TCODE_OBJECT_RECORD: return ObjectTitle;
        case File3dmTypeCodes.TCODE_PAGEVIEWGROUP_RECORD: return LayoutGroupRecordTitle;
        case File3dmTypeCodes.TCODE_HISTORYRECORD_RECORD: return HistoryRecordTitle;
        case File3dmTypeCodes.TCODE_USER_RECORD: return ModelUserDataTitle;
        case File3dmTypeCodes.TCODE_VIEW_RECORD: return ViewTitle;
        case File3dmTypeCodes.TCODE_OBSOLETE_LAYERSET_RECORD: return ObsoleteLayerSetTitle;

        // The current mesh object code and TCODE_OLD_FULLMESH both show as Mesh. The other old
        // mesh codes in MatchableTcodesV1 have no case here and get "".
        case File3dmTypeCodes.TCODE_MESH_OBJECT:
        case File3dmTypeCodes.TCODE_OLD_FULLMESH:
          return MeshTitle;

        // Each of the three dimension entity codes has a case of its own here instead of the
        // DimStyle grouping used by ModelComponentTypeForTcode.
        case File3dmTypeCodes.TCODE_LINEAR_DIMENSION: return DimLinearTitle;
        case File3dmTypeCodes.TCODE_ANGULAR_DIMENSION: return DimOrdinateTitle;
        case File3dmTypeCodes.TCODE_RADIAL_DIMENSION: return DimRadialTitle;

        // These single entity and view codes come from MatchableTcodesV1. Only this handful of
        // that list's names has a title, so most V1 codes return "" from this method.
        case File3dmTypeCodes.TCODE_RH_POINT: return PointTitle;
        case File3dmTypeCodes.TCODE_TEXT_BLOCK: return TextTitle;
        case File3dmTypeCodes.TCODE_RHINOIO_OBJECT_BREP: return BRepTitle;
        case File3dmTypeCodes.TCODE_RHINOIO_OBJECT_NURBS_CURVE: return NurbsCurveTitle;
        case File3dmTypeCodes.TCODE_NAMED_VIEW: return NamedViewTitle;
        case File3dmTypeCodes.TCODE_VIEWPORT: return ViewportTitle;
        case File3dmTypeCodes.TCODE_LEGACY_FAC:
          return LegacyFaceTitle;
        case File3dmTypeCodes.TCODE_LEGACY_CRV: return LegacyCurveTitle;

        // An empty string, not null, marks an unknown code. This lets callers concatenate or
        // display the result without a null check, and string.IsNullOrEmpty detects the miss.
        default: return "";
      }
    }

    /// <summary>
    /// Builds the name-to-value table for TryParse. GetFields with Static and Public returns the
    /// public static fields, and IsLiteral together with !IsInitOnly keeps only `const`
    /// declarations, excluding static readonly fields. The type check skips any constant that is
    /// not a `uint`, so the `(uint)` unboxing cast cannot fail. GetValue(null) is used because the
    /// fields are static. System.Lazy in its default mode runs this once, thread-safely, on the
    /// first access to Value.
    /// </summary>
    static readonly System.Lazy<Dictionary<string, uint>> m_tcodeNameToValue = new System.Lazy<Dictionary<string, uint>>(() =>
    {
      // Build a dictionary by reflecting on the constants defined on File3dmTypeCodes
      return typeof(File3dmTypeCodes)
        .GetFields(System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.Public)
        .Where(f => f.IsLiteral && !f.IsInitOnly && f.FieldType == typeof(uint))
        .ToDictionary(
          f => f.Name,
          f => (uint)f.GetValue(null)
        );
    });

    /// <summary>
    /// Builds the reverse table used by ToTcodeString with the same field filter. ToDictionary
    /// throws ArgumentException on a repeated key, so this relies on every `uint` constant on
    /// File3dmTypeCodes having a distinct value. A default-mode Lazy would cache such an exception
    /// and rethrow it on every later access.
    /// </summary>
    static readonly System.Lazy<Dictionary<uint, string>> m_tcodeValueToName = new System.Lazy<Dictionary<uint, string>>(() =>
    {
      return typeof(File3dmTypeCodes)
        .GetFields(System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.Public)
        .Where(f => f.IsLiteral && !f.IsInitOnly && f.FieldType == typeof(uint))
        .ToDictionary(
          f => (uint)f.GetValue(null),
          f => f.Name
        );
    });


    /// <summary>
    /// The five properties-section codes that count as matchable. As in every list below, nameof
    /// turns each constant into its name string at compile time, so a misspelt constant fails the
    /// build rather than failing TryParse at run time.
    /// </summary>
    public static readonly List<string> MatchablePropertiesTcodes = new List<string>
    {
      nameof(File3dmTypeCodes.TCODE_PROPERTIES_REVISIONHISTORY),
      nameof(File3dmTypeCodes.TCODE_PROPERTIES_NOTES),
      nameof(File3dmTypeCodes.TCODE_PROPERTIES_PREVIEWIMAGE),
      nameof(File3dmTypeCodes.TCODE_PROPERTIES_COMPRESSED_PREVIEWIMAGE),
      nameof(File3dmTypeCodes.TCODE_PROPERTIES_APPLICATION)
    };

    /// <summary>
    /// The thirteen settings-section codes that count as matchable. The trailing comma after the
    /// last entry is allowed in a collection initializer and adds no element.
    /// </summary>
    public static readonly List<string> MatchableSettingsTcodes = new List<string>
    {
      nameof(File3dmTypeCodes.TCODE_SETTINGS_PLUGINLIST),
      nameof(File3dmTypeCodes.TCODE_SETTINGS_UNITSANDTOLS),
      nameof(File3dmTypeCodes.TCODE_SETTINGS_RENDERMESH),
      nameof(File3dmTypeCodes.TCODE_SETTINGS_ANALYSISMESH),
      nameof(File3dmTypeCodes.TCODE_SETTINGS_ANNOTATION),
      nameof(File3dmTypeCodes.TCODE_SETTINGS_NAMED_CPLANE_LIST),
      nameof(File3dmTypeCodes.TCODE_SETTINGS_NAMED_VIEW_LIST),
      nameof(File3dmTypeCodes.TCODE_SETTINGS_VIEW_LIST),
      nameof(File3dmTypeCodes.TCODE_SETTINGS_CURRENT_MATERIAL_INDEX),
      nameof(File3dmTypeCodes.TCODE_SETTINGS_CURRENT_COLOR),
      nameof(File3dmTypeCodes.TCODE_SETTINGS_RENDER),
      nameof(File3dmTypeCodes.TCODE_SETTINGS_GRID_DEFAULTS),
      nameof(File3dmTypeCodes.TCODE_SETTINGS_ATTRIBUTES),
    };

    /// <summary>
    /// The twenty table codes that count as matchable, starting with the properties and settings
    /// tables that enclose the two lists above.
    /// </summary>
    public static readonly List<string> MatchableTableTcodes = new List<string>
    {
      nameof(File3dmTypeCodes.TCODE_PROPERTIES_TABLE),
      nameof(File3dmTypeCodes.TCODE_SETTINGS_TABLE),
      nameof(File3dmTypeCodes.TCODE_BITMAP_TABLE),
      nameof(File3dmTypeCodes.TCODE_DIMSTYLE_TABLE),
      nameof(File3dmTypeCodes.TCODE_FONT_TABLE),
      nameof(File3dmTypeCodes.TCODE_GROUP_TABLE),
      nameof(File3dmTypeCodes.TCODE_HATCHPATTERN_TABLE),
      nameof(File3dmTypeCodes.TCODE_HISTORYRECORD_TABLE),
      nameof(File3dmTypeCodes.TCODE_INSTANCE_DEFINITION_TABLE),
      nameof(File3dmTypeCodes.TCODE_LAYER_TABLE),
      nameof(File3dmTypeCodes.TCODE_LIGHT_TABLE),
      nameof(File3dmTypeCodes.TCODE_LINETYPE_TABLE),
      nameof(File3dmTypeCodes.TCODE_MARKUP_TABLE),
      nameof(File3dmTypeCodes.TCODE_MATERIAL_TABLE),
      nameof(File3dmTypeCodes.TCODE_OBJECT_TABLE),
      nameof(File3dmTypeCodes.TCODE_SECTION_STYLE_TABLE),
      nameof(File3dmTypeCodes.TCODE_TEXTURE_MAPPING_TABLE),
      nameof(File3dmTypeCodes.TCODE_USER_TABLE),
      nameof(File3dmTypeCodes.TCODE_OBSOLETE_LAYERSET_TABLE),
      nameof(File3dmTypeCodes.TCODE_PAGEVIEWGROUP_TABLE)
    };

    /// <summary>
    /// The nineteen record codes that count as matchable. Each one pairs with a table in
    /// MatchableTableTcodes except TCODE_VIEW_RECORD, whose table code does not appear there.
    /// </summary>
    public static readonly List<string> MatchableRecordTcodes = new List<string>
    {
      nameof(File3dmTypeCodes.TCODE_BITMAP_RECORD),
      nameof(File3dmTypeCodes.TCODE_DIMSTYLE_RECORD),
      nameof(File3dmTypeCodes.TCODE_FONT_RECORD),
      nameof(File3dmTypeCodes.TCODE_GROUP_RECORD),
      nameof(File3dmTypeCodes.TCODE_HATCHPATTERN_RECORD),
      nameof(File3dmTypeCodes.TCODE_HISTORYRECORD_RECORD),
      nameof(File3dmTypeCodes.TCODE_INSTANCE_DEFINITION_RECORD),
      nameof(File3dmTypeCodes.TCODE_LAYER_RECORD),
      nameof(File3dmTypeCodes.TCODE_LIGHT_RECORD),
      nameof(File3dmTypeCodes.TCODE_LINETYPE_RECORD),
      nameof(File3dmTypeCodes.TCODE_MARKUP_RECORD),
      nameof(File3dmTypeCodes.TCODE_MATERIAL_RECORD),
      nameof(File3dmTypeCodes.TCODE_OBJECT_RECORD),
      nameof(File3dmTypeCodes.TCODE_OBSOLETE_LAYERSET_RECORD),
      nameof(File3dmTypeCodes.TCODE_SECTION_STYLE_RECORD),
      nameof(File3dmTypeCodes.TCODE_TEXTURE_MAPPING_RECORD),
      nameof(File3dmTypeCodes.TCODE_USER_RECORD),
      nameof(File3dmTypeCodes.TCODE_VIEW_RECORD),
      nameof(File3dmTypeCodes.TCODE_PAGEVIEWGROUP_RECORD)
    };

    /// <summary>
    /// Static field initializers run in textual order, so this line must stay below the four lists
    /// it joins. Moved above them, it would see null fields and Concat would throw
    /// ArgumentNullException while the type initializes. The combined list is a separate copy,
    /// ordered tables, records, properties, then settings, and built once. Later edits to the
    /// source lists, which are public and mutable, do not reach it.
    /// </summary>
    public static readonly List<string> MatchableTcodes = MatchableTableTcodes.Concat(MatchableRecordTcodes).Concat(MatchablePropertiesTcodes).Concat(MatchableSettingsTcodes).ToList();

    /// <summary>
    /// A separate set of matchable names kept apart from MatchableTcodes and not joined into it. A
    /// caller that wants these codes must read this list on its own.
    /// </summary>
    public static readonly List<string> MatchableTcodesV1 = new List<string>
    {
      nameof(File3dmTypeCodes.TCODE_ANNOTATION_SETTINGS),
      nameof(File3dmTypeCodes.TCODE_TEXT_BLOCK),
      nameof(File3dmTypeCodes.TCODE_ANNOTATION_LEADER),
      nameof(File3dmTypeCodes.TCODE_LINEAR_DIMENSION),
      nameof(File3dmTypeCodes.TCODE_ANGULAR_DIMENSION),
      nameof(File3dmTypeCodes.TCODE_RADIAL_DIMENSION),
      nameof(File3dmTypeCodes.TCODE_RHINOIO_OBJECT_NURBS_CURVE),
      nameof(File3dmTypeCodes.TCODE_RHINOIO_OBJECT_NURBS_SURFACE),
      nameof(File3dmTypeCodes.TCODE_RHINOIO_OBJECT_BREP),
      nameof(File3dmTypeCodes.TCODE_RHINOIO_OBJECT_DATA),
      nameof(File3dmTypeCodes.TCODE_RHINOIO_OBJECT_END),
      nameof(File3dmTypeCodes.TCODE_LEGACY_ASM),
      nameof(File3dmTypeCodes.TCODE_LEGACY_PRT),
      nameof(File3dmTypeCodes.TCODE_LEGACY_SHL),
      nameof(File3dmTypeCodes.TCODE_LEGACY_FAC),
      nameof(File3dmTypeCodes.TCODE_LEGACY_BND),
      nameof(File3dmTypeCodes.TCODE_LEGACY_TRM),
      nameof(File3dmTypeCodes.TCODE_LEGACY_SRF),
      nameof(File3dmTypeCodes.TCODE_LEGACY_CRV),
      nameof(File3dmTypeCodes.TCODE_LEGACY_SPL),
      nameof(File3dmTypeCodes.TCODE_LEGACY_PNT),
      nameof(File3dmTypeCodes.TCODE_STUFF),
      nameof(File3dmTypeCodes.TCODE_LEGACY_ASMSTUFF),
      nameof(File3dmTypeCodes.TCODE_LEGACY_PRTSTUFF),
      nameof(File3dmTypeCodes.TCODE_LEGACY_SHLSTUFF),
      nameof(File3dmTypeCodes.TCODE_LEGACY_FACSTUFF),
      nameof(File3dmTypeCodes.TCODE_LEGACY_BNDSTUFF),
      nameof(File3dmTypeCodes.TCODE_LEGACY_TRMSTUFF),
      nameof(File3dmTypeCodes.TCODE_LEGACY_SRFSTUFF),
      nameof(File3dmTypeCodes.TCODE_LEGACY_CRVSTUFF),
      nameof(File3dmTypeCodes.TCODE_LEGACY_SPLSTUFF),
      nameof(File3dmTypeCodes.TCODE_LEGACY_PNTSTUFF),
      nameof(File3dmTypeCodes.TCODE_RH_POINT),
      nameof(File3dmTypeCodes.TCODE_RH_SPOTLIGHT),
      nameof(File3dmTypeCodes.TCODE_OLD_RH_TRIMESH),
      nameof(File3dmTypeCodes.TCODE_OLD_MESH_VERTEX_NORMALS),
      nameof(File3dmTypeCodes.TCODE_OLD_MESH_UV),
      nameof(File3dmTypeCodes.TCODE_OLD_FULLMESH),
      nameof(File3dmTypeCodes.TCODE_MESH_OBJECT),
      nameof(File3dmTypeCodes.TCODE_COMPRESSED_MESH_GEOMETRY),
      nameof(File3dmTypeCodes.TCODE_ANALYSIS_MESH),
      nameof(File3dmTypeCodes.TCODE_NAME),
      nameof(File3dmTypeCodes.TCODE_VIEW),
      nameof(File3dmTypeCodes.TCODE_CPLANE),
      nameof(File3dmTypeCodes.TCODE_NAMED_CPLANE),
      nameof(File3dmTypeCodes.TCODE_NAMED_VIEW),
      nameof(File3dmTypeCodes.TCODE_VIEWPORT),
      nameof(File3dmTypeCodes.TCODE_SHOWGRID),
      nameof(File3dmTypeCodes.TCODE_SHOWGRIDAXES),
      nameof(File3dmTypeCodes.TCODE_SHOWWORLDAXES),
      nameof(File3dmTypeCodes.TCODE_VIEWPORT_POSITION),
      nameof(File3dmTypeCodes.TCODE_VIEWPORT_TRACEINFO),
      nameof(File3dmTypeCodes.TCODE_SNAPSIZE),
      nameof(File3dmTypeCodes.TCODE_NEAR_CLIP_PLANE),
      nameof(File3dmTypeCodes.TCODE_HIDE_TRACE),
      nameof(File3dmTypeCodes.TCODE_NOTES),
      nameof(File3dmTypeCodes.TCODE_UNIT_AND_TOLERANCES),
      nameof(File3dmTypeCodes.TCODE_MAXIMIZED_VIEWPORT),
      nameof(File3dmTypeCodes.TCODE_VIEWPORT_WALLPAPER),
      nameof(File3dmTypeCodes.TCODE_SUMMARY),
      nameof(File3dmTypeCodes.TCODE_BITMAPPREVIEW),
      nameof(File3dmTypeCodes.TCODE_VIEWPORT_DISPLAY_MODE),
      nameof(File3dmTypeCodes.TCODE_LAYERTABLE),
      nameof(File3dmTypeCodes.TCODE_LAYERREF),
      nameof(File3dmTypeCodes.TCODE_XDATA),
      nameof(File3dmTypeCodes.TCODE_RGB),
      nameof(File3dmTypeCodes.TCODE_TEXTUREMAP),
      nameof(File3dmTypeCodes.TCODE_BUMPMAP),
      nameof(File3dmTypeCodes.TCODE_TRANSPARENCY),
      nameof(File3dmTypeCodes.TCODE_DISP_AM_RESOLUTION),
      nameof(File3dmTypeCodes.TCODE_RGBDISPLAY),
      nameof(File3dmTypeCodes.TCODE_RENDER_MATERIAL_ID),
      nameof(File3dmTypeCodes.TCODE_LAYER),
      nameof(File3dmTypeCodes.TCODE_LAYER_OBSELETE_1),
      nameof(File3dmTypeCodes.TCODE_LAYER_OBSELETE_2),
      nameof(File3dmTypeCodes.TCODE_LAYER_OBSELETE_3),
      nameof(File3dmTypeCodes.TCODE_LAYERON),
      nameof(File3dmTypeCodes.TCODE_LAYERTHAWED),
      nameof(File3dmTypeCodes.TCODE_LAYERLOCKED),
      nameof(File3dmTypeCodes.TCODE_LAYERVISIBLE),
      nameof(File3dmTypeCodes.TCODE_LAYERPICKABLE),
      nameof(File3dmTypeCodes.TCODE_LAYERSNAPABLE),
      nameof(File3dmTypeCodes.TCODE_LAYERRENDERABLE),
      nameof(File3dmTypeCodes.TCODE_LAYERSTATE),
      nameof(File3dmTypeCodes.TCODE_LAYERINDEX),
      nameof(File3dmTypeCodes.TCODE_LAYERMATERIALINDEX),
      nameof(File3dmTypeCodes.TCODE_RENDERMESHPARAMS),
      nameof(File3dmTypeCodes.TCODE_DISP_CPLINES),
      nameof(File3dmTypeCodes.TCODE_DISP_MAXLENGTH),
      nameof(File3dmTypeCodes.TCODE_CURRENTLAYER),
      nameof(File3dmTypeCodes.TCODE_LAYERNAME),
      nameof(File3dmTypeCodes.TCODE_LEGACY_TOL_FIT),
      nameof(File3dmTypeCodes.TCODE_LEGACY_TOL_ANGLE),
      nameof(File3dmTypeCodes.TCODE_DICTIONARY),
      nameof(File3dmTypeCodes.TCODE_DICTIONARY_ID),
      nameof(File3dmTypeCodes.TCODE_DICTIONARY_ENTRY),
      nameof(File3dmTypeCodes.TCODE_DICTIONARY_END)
    };
  }
}
