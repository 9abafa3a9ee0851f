/*
 * Translates between the names and numeric values of the File3dmTypeCodes constants, and maps
 * either form to a Rhino ModelComponentType and to a readable title. The name-to-value and
 * value-to-name dictionaries are built by reflection on first use and back TryParse and the
 * ToTcodeString extension. The remaining methods are fixed switch tables keyed either by name
 * string or by uint value, each with its own fallback for codes it does not list. The Matchable
 * lists are static name sets that sort codes into tables, records, properties and settings, plus a
 * separate V1 list. MatchableTcodes concatenates the first four once, during type initialization.
 */
using Rhino;
using Rhino.DocObjects;
using Rhino.FileIO;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using static Rhino.FileIO.File3dmTypeCodes;

/// <summary>
/// The class holds no state apart from the lazily built lookup dictionaries and the static lists,
/// so no member needs any setup first. The name-based and value-based methods come in pairs, and a
/// caller can move between the two forms with TryParse and ToTcodeString.
/// </summary>
public static class TcodeParser
{    const string revisionHistoryTitle = "Revision History";
    const string notesTitle = "Notes";
    const string previewImageTitle = "Preview Image";
    const string applicationTitle = "Application";
    const string pluginListTitle = "Plugin List";
    const string unitsTolsTitle = "Units and Tolerances Settings";
    const string renderMeshSettingsTitle = "Render Mesh Settings";
    const string analysisMeshTitle = "Analysis Mesh Settings";
    const string annotationSettingsTitle = "Annotation Settings";
    const string namedCPlaneSettingsTitle = "Named CPlanes Settings";
    const string namedViewSettingsTitle = "Named Views Settings";
    const string viewListTitle = "View List";
    const string currentMaterialIndexTitle = "Current Material Settings";
    const string currentColorIndexTitle = "Current Color Settings";
    const string renderSettingsTitle = "Render Settings";
    const string gridDefaultsSettingsTitle = "Grid Defaults";
    const string attributesTitle = "Attributes";
    const string propertiesTableTitle = "Properties Table";
    const string settingsTableTitle = "Settings Table";
    const string embeddedImageTableTitle = "Embedded image Table";
    const string textureMappingTableTitle = "Texture Mapping Table";
    const string materialsTableTitle = "Materials Table";
    const string linetypeTableTitle = "Linetype Table";
    const string layerTableTitle = "Layer Table";
    const string groupTableTitle = "Group Table";
    const string fontTableTitle = "Font Table";
    const string dimStyleTableTitle = "Annotation Style Table";
    const string lightTableTitle = "Light Table";
    const string hatchPatternTableTitle = "HatchPattern Table";
    const string sectionStyleTableTitle = "Section Style Table";
    const string markupTableTitle = "Markup Table";
    const string instanceDefinitionTableTitle = "Block Definition Table";
    const string objectTableTitle = "Object Table";
    const string historyRecordTableTitle = "History Record Table";
    const string modelUserDataTableTitle = "Model User Data Table";
    const string obsoleteLayerSetTableTitle = "Layer Set Table (Obsolete)";
    const string embeddedImageTitle = "Embedded image";
    const string textureMappingTitle = "Texture Map";
    const string materialTitle = "Material";
    const string linetypeTitle = "Linetype";
    const string layerTitle = "Layer";
    const string groupTitle = "Group";
    const string fontTitle = "Font";
    const string dimStyleTitle = "Dim Style";
    const string lightTitle = "Light";
    const string hatchPatternTitle = "Hatch Pattern";
    const string sectionStyleTitle = "Section Style";
    const string markupTitle = "Markup";
    const string instanceDefinitionTitle = "Block Definition";
    const string objectTitle = "Object";
    const string historyRecordTitle = "History Record";
    const string modelUserDataTitle = "Model User Data";
    const string viewTitle = "View";
    const string obsoleteLayerSetTitle = "LayerSet (Obsolete)";
    /// <summary>
    /// Titles for individual object and legacy chunks; only TitleForTcodeString returns these, as
    /// TitleForTcode has no case that uses them.
    /// </summary>
    const string meshTitle = "Mesh";
    const string dimRadialTitle = "Dim Radial";
    const string dimLinearTitle = "Dim Linear";
    const string dimOrdinateTitle = "Dim Ordinate";
    const string pointTitle = "Point";
    const string textTitle = "Text";
    const string bRepTitle = "BRep";
    const string nurbsCurveTitle = "NURBS Curve";
    const string namedViewTitle = "Named View";
    const string viewportTitle = "Viewport";
    const string legacyFaceTitle = "Legacy Face";
    const string legacyCurveTitle = "Legacy Curve";

    /// <summary>
    /// Maps each public const uint of File3dmTypeCodes from its field name to its value; IsLiteral
    /// keeps only const fields and the type check drops constants of other types. Lazy defers the
    /// reflection until the first TryParse call, and in its default thread-safe mode it runs the
    /// factory once even if several threads ask at the same time. Keys use the default ordinal,
    /// case-sensitive string comparer, so "tcode_layer_table" does not match.
    /// </summary>
    static readonly Lazy<Dictionary<string, uint>> m_tcodeNameToValue = new Lazy<Dictionary<string, uint>>(() =>
        typeof(File3dmTypeCodes)
            .GetFields(BindingFlags.Static | BindingFlags.Public)
            .Where(f => f.IsLiteral && !f.IsInitOnly && f.FieldType == typeof(uint))
            .ToDictionary(f => f.Name, f => (uint)f.GetValue(null)));

    /// <summary>
    /// Reverse of the name map, built by the same reflection filter and read by ToTcodeString.
    /// ToDictionary throws ArgumentException on a repeated key, so this map can be built only while
    /// no two uint constants share a value. Such an exception would appear on the first
    /// ToTcodeString call, not when the type loads.
    /// </summary>
    static readonly Lazy<Dictionary<uint, string>> m_tcodeValueToName = new Lazy<Dictionary<uint, string>>(() =>
        typeof(File3dmTypeCodes)
            .GetFields(BindingFlags.Static | BindingFlags.Public)
            .Where(f => f.IsLiteral && !f.IsInitOnly && f.FieldType == typeof(uint))
            .ToDictionary(f => (uint)f.GetValue(null), f => f.Name));

    /// <summary>
    /// Exact name lookup: for example "TCODE_LAYER_TABLE" returns true and sets result to that
    /// constant's value. On a miss it returns false with result 0. A null name makes the dictionary
    /// throw ArgumentNullException instead of returning false.
    /// </summary>
    public static bool TryParse(string tcodeName, out uint result)
        => m_tcodeNameToValue.Value.TryGetValue(tcodeName, out result);

    /// <summary>
    /// Extension method, so a caller can write tcode.ToTcodeString(). For any value that belongs to
    /// a constant, it is the inverse of TryParse.
    /// </summary>
    public static string ToTcodeString(this uint tcode)
    {
        // The bool result is discarded. On a miss, TryGetValue leaves tcodeString null, so an
        // unknown value returns null, not an empty string. Passing that null on to
        // TitleForTcodeString reaches its default branch and returns null again.
        m_tcodeValueToName.Value.TryGetValue(tcode, out string tcodeString);
        return tcodeString;
    }

    /// <summary>
    /// Classifies a code by its constant name into a Rhino component kind; the table code, the
    /// record code and some member codes of one kind all map to the same value. Matching is exact
    /// and case-sensitive, and null or unrecognised names fall to the default branch and give
    /// Unset.
    /// </summary>
    public static ModelComponentType ModelComponentTypeForTcodeString(string tcodeString)
    {
        switch (tcodeString)
        {
            // Bitmaps
            case "TCODE_BITMAP_TABLE":
            case "TCODE_BITMAP_RECORD":
            case "TCODE_PROPERTIES_PREVIEWIMAGE":
                return ModelComponentType.Image;

            // Dim Styles
            case "TCODE_DIMSTYLE_TABLE":
            case "TCODE_DIMSTYLE_RECORD":
            // Dimension and leader object codes report DimStyle rather than ModelGeometry, which
            // groups them with the annotation style table.
            case "TCODE_ANNOTATION_LEADER":
            case "TCODE_LINEAR_DIMENSION":
            case "TCODE_ANGULAR_DIMENSION":
            case "TCODE_RADIAL_DIMENSION":
                return ModelComponentType.DimStyle;

            // Fonts
            case "TCODE_FONT_TABLE":
            case "TCODE_FONT_RECORD":
                // Both font codes give Unset, the same value as an unknown code, so this result
                // alone cannot tell a font chunk from an unrecognised one.
                return ModelComponentType.Unset;

            // Groups
            case "TCODE_GROUP_TABLE":
            case "TCODE_GROUP_RECORD":
                return ModelComponentType.Group;

            // Hatch Patterns
            case "TCODE_HATCHPATTERN_TABLE":
            case "TCODE_HATCHPATTERN_RECORD":
                return ModelComponentType.HatchPattern;

            // History Records
            case "TCODE_HISTORYRECORD_TABLE":
            case "TCODE_HISTORYRECORD_RECORD":
                return ModelComponentType.HistoryRecord;

            // Block Definitions
            case "TCODE_INSTANCE_DEFINITION_TABLE":
            case "TCODE_INSTANCE_DEFINITION_RECORD":
                return ModelComponentType.InstanceDefinition;

            // Layers
            case "TCODE_LAYER_TABLE":
            case "TCODE_LAYER_RECORD":
            // TCODE_LAYER sits beside the table and record codes, so a bare layer chunk also
            // classifies as Layer.
            case "TCODE_LAYER":
                return ModelComponentType.Layer;

            // Lights
            case "TCODE_LIGHT_TABLE":
            case "TCODE_LIGHT_RECORD":
                return ModelComponentType.RenderLight;

            // Linetypes
            case "TCODE_LINETYPE_TABLE":
            case "TCODE_LINETYPE_RECORD":
                return ModelComponentType.LinePattern;

            // Markups
            case "TCODE_MARKUP_TABLE":
            case "TCODE_MARKUP_RECORD":
                return ModelComponentType.Markup;

            // Materials
            case "TCODE_MATERIAL_TABLE":
            case "TCODE_MATERIAL_RECORD":
                return ModelComponentType.RenderMaterial;

            // Objects
            case "TCODE_OBJECT_TABLE":
            case "TCODE_OBJECT_RECORD":
            case "TCODE_RHINOIO_OBJECT_NURBS_CURVE":
            case "TCODE_RHINOIO_OBJECT_NURBS_SURFACE":
            case "TCODE_RHINOIO_OBJECT_BREP":
            case "TCODE_RHINOIO_OBJECT_DATA":
            case "TCODE_RHINOIO_OBJECT_END":
                return ModelComponentType.ModelGeometry;

            // Layer Sets (Obsolete)
            case "TCODE_OBSOLETE_LAYERSET_TABLE":
            case "TCODE_OBSOLETE_LAYERSET_RECORD":
                // The obsolete layer set codes share the Layer kind with the current layer codes,
                // so a Layer result does not show which of the two tables a chunk came from.
                return ModelComponentType.Layer;

            // Section Styles
            case "TCODE_SECTION_STYLE_TABLE":
            case "TCODE_SECTION_STYLE_RECORD":
                return ModelComponentType.SectionStyle;

            // Texture Mappings
            case "TCODE_TEXTURE_MAPPING_TABLE":
            case "TCODE_TEXTURE_MAPPING_RECORD":
                return ModelComponentType.TextureMapping;

            // User Data
            case "TCODE_USER_TABLE":
            case "TCODE_USER_RECORD":
                // Both user data codes report Mixed; no other code in this switch does.
                return ModelComponentType.Mixed;

            // Views
            case "TCODE_VIEW_RECORD":
                // View records give Unset, the same as the default branch below, so removing this
                // case would change no result.
                return ModelComponentType.Unset;

            // Mismatched or Unknown
            default:
                return ModelComponentType.Unset;
        }
    }

    /// <summary>
    /// Value-based twin of ModelComponentTypeForTcodeString, for callers that hold the numeric code
    /// rather than its name.
    /// </summary>
    public static ModelComponentType ModelComponentTypeForTcode(uint tcode)
    {
        // C# forbids two case labels with the same constant value in one switch, so every constant
        // listed here must have a distinct value. If two of them ever shared a value, this switch
        // would no longer build.
        switch (tcode)
        {
            case File3dmTypeCodes.TCODE_BITMAP_TABLE:
            case File3dmTypeCodes.TCODE_PROPERTIES_PREVIEWIMAGE:
            case File3dmTypeCodes.TCODE_PROPERTIES_COMPRESSED_PREVIEWIMAGE:
            case File3dmTypeCodes.TCODE_BITMAP_RECORD:
                return ModelComponentType.Image;

            case File3dmTypeCodes.TCODE_LINEAR_DIMENSION:
            case File3dmTypeCodes.TCODE_ANGULAR_DIMENSION:
            case File3dmTypeCodes.TCODE_RADIAL_DIMENSION:
            case File3dmTypeCodes.TCODE_DIMSTYLE_TABLE:
            case File3dmTypeCodes.TCODE_DIMSTYLE_RECORD:
                return ModelComponentType.DimStyle;

            case File3dmTypeCodes.TCODE_FONT_TABLE:
            case File3dmTypeCodes.TCODE_FONT_RECORD:
                return ModelComponentType.Unset;

            case File3dmTypeCodes.TCODE_GROUP_TABLE:
            case File3dmTypeCodes.TCODE_GROUP_RECORD:
                return ModelComponentType.Group;

            case File3dmTypeCodes.TCODE_HATCHPATTERN_TABLE:
            case File3dmTypeCodes.TCODE_HATCHPATTERN_RECORD:
                return ModelComponentType.HatchPattern;

            case File3dmTypeCodes.TCODE_HISTORYRECORD_TABLE:
            case File3dmTypeCodes.TCODE_HISTORYRECORD_RECORD:
                return ModelComponentType.HistoryRecord;

            case File3dmTypeCodes.TCODE_INSTANCE_DEFINITION_TABLE:
            case File3dmTypeCodes.TCODE_INSTANCE_DEFINITION_RECORD:
                return ModelComponentType.InstanceDefinition;

            case File3dmTypeCodes.TCODE_LAYER:
            case File3dmTypeCodes.TCODE_LAYER_TABLE:
            case File3dmTypeCodes.TCODE_LAYER_RECORD:
                return ModelComponentType.Layer;

            case File3dmTypeCodes.TCODE_LIGHT_TABLE:
            case File3dmTypeCodes.TCODE_LIGHT_RECORD:
                return ModelComponentType.RenderLight;

            case File3dmTypeCodes.TCODE_LINETYPE_TABLE:
            case File3dmTypeCodes.TCODE_LINETYPE_RECORD:
                return ModelComponentType.LinePattern;

            case File3dmTypeCodes.TCODE_MATERIAL_TABLE:
            case File3dmTypeCodes.TCODE_MATERIAL_RECORD:
                return ModelComponentType.RenderMaterial;

            case File3dmTypeCodes.TCODE_RHINOIO_OBJECT_NURBS_CURVE:
            case File3dmTypeCodes.TCODE_RHINOIO_OBJECT_NURBS_SURFACE:
            case File3dmTypeCodes.TCODE_RHINOIO_OBJECT_BREP:
            case File3dmTypeCodes.TCODE_RHINOIO_OBJECT_DATA:
            case File3dmTypeCodes.TCODE_RHINOIO_OBJECT_END:
            case File3dmTypeCodes.TCODE_OBJECT_TABLE:
            case File3dmTypeCodes.TCODE_OBJECT_RECORD:
                return ModelComponentType.ModelGeometry;

            case File3dmTypeCodes.TCODE_OBSOLETE_LAYERSET_TABLE:
            case File3dmTypeCodes.TCODE_OBSOLETE_LAYERSET_RECORD:
                return ModelComponentType.Layer;

            case File3dmTypeCodes.TCODE_TEXTURE_MAPPING_TABLE:
            case File3dmTypeCodes.TCODE_TEXTURE_MAPPING_RECORD:
                return ModelComponentType.TextureMapping;

            case File3dmTypeCodes.TCODE_USER_TABLE:
            case File3dmTypeCodes.TCODE_USER_RECORD:
                return ModelComponentType.Mixed;

            case File3dmTypeCodes.TCODE_VIEW_RECORD:
                return ModelComponentType.Unset;

            default:
                return ModelComponentType.Unset;
        }
    }

    /// <summary>
    /// Turns a code name into a display title. Names without a case, including most entries of
    /// MatchableTcodesV1 such as "TCODE_LAYERNAME", come back unchanged. Every case returns a
    /// non-empty title, so a non-empty name never yields an empty string.
    /// </summary>
    public static string TitleForTcodeString(string tcodeString)
    {
        switch (tcodeString)
        {
            // "Primary" Table TCODEs
            case "TCODE_PROPERTIES_TABLE": return propertiesTableTitle;
            // Table names map to the plural "... Table" titles, and the record cases below map the
            // same kind to the singular title. For example, "TCODE_LAYER_TABLE" gives "Layer
            // Table" and "TCODE_LAYER_RECORD" gives "Layer".
            case "TCODE_SETTINGS_TABLE": return settingsTableTitle;
            case "TCODE_BITMAP_TABLE": return embeddedImageTableTitle;
            case "TCODE_TEXTURE_MAPPING_TABLE": return textureMappingTableTitle;
            case "TCODE_MATERIAL_TABLE": return materialsTableTitle;
            case "TCODE_LINETYPE_TABLE": return linetypeTableTitle;
            case "TCODE_LAYER_TABLE": return layerTableTitle;
            case "TCODE_GROUP_TABLE": return groupTableTitle;
            case "TCODE_FONT_TABLE": return fontTableTitle;
            case "TCODE_DIMSTYLE_TABLE": return dimStyleTableTitle;
            case "TCODE_LIGHT_TABLE": return lightTableTitle;
            case "TCODE_HATCHPATTERN_TABLE": return hatchPatternTableTitle;
            case "TCODE_SECTION_STYLE_TABLE": return sectionStyleTableTitle;
            case "TCODE_MARKUP_TABLE": return markupTableTitle;
            case "TCODE_INSTANCE_DEFINITION_TABLE": return instanceDefinitionTableTitle;
            case "TCODE_OBJECT_TABLE": return objectTableTitle;
            case "TCODE_HISTORYRECORD_TABLE": return historyRecordTableTitle;
            case "TCODE_USER_TABLE": return modelUserDataTableTitle;
            case "TCODE_OBSOLETE_LAYERSET_TABLE": return obsoleteLayerSetTableTitle;

            // Records
            case "TCODE_BITMAP_RECORD": return embeddedImageTitle;
            case "TCODE_TEXTURE_MAPPING_RECORD": return textureMappingTitle;
            case "TCODE_MATERIAL_RECORD": return materialTitle;
            case "TCODE_LINETYPE_RECORD": return linetypeTitle;
            case "TCODE_LAYER_RECORD":
            // TCODE_LAYER falls through to the record title, so the bare layer code and the layer
            // record both read "Layer". The three TCODE_LAYER_OBSELETE names further down reach
            // the same text.
            case "TCODE_LAYER": return layerTitle;
            case "TCODE_GROUP_RECORD": return groupTitle;
            case "TCODE_FONT_RECORD": return fontTitle;
            case "TCODE_DIMSTYLE_RECORD": return dimStyleTitle;
            case "TCODE_LIGHT_RECORD": return lightTitle;
            case "TCODE_HATCHPATTERN_RECORD": return hatchPatternTitle;
            case "TCODE_SECTION_STYLE_RECORD": return sectionStyleTitle;
            case "TCODE_MARKUP_RECORD": return markupTitle;
            case "TCODE_INSTANCE_DEFINITION_RECORD": return instanceDefinitionTitle;
            case "TCODE_OBJECT_RECORD": return objectTitle;
            case "TCODE_HISTORYRECORD_RECORD": return historyRecordTitle;
            case "TCODE_USER_RECORD": return modelUserDataTitle;
            case "TCODE_VIEW_RECORD": return viewTitle;
            case "TCODE_OBSOLETE_LAYERSET_RECORD": return obsoleteLayerSetTitle;

            // Settings
            case "TCODE_PROPERTIES_REVISIONHISTORY": return revisionHistoryTitle;
            case "TCODE_PROPERTIES_NOTES":
            case "TCODE_NOTES": return notesTitle;
            case "TCODE_PROPERTIES_PREVIEWIMAGE":
            case "TCODE_PROPERTIES_COMPRESSED_PREVIEWIMAGE":
            // Three names share one title: both preview image property codes and
            // TCODE_BITMAPPREVIEW read "Preview Image". Notes, units and annotation follow the
            // same pattern, each pairing a properties or settings code with a standalone code from
            // the V1 list.
            case "TCODE_BITMAPPREVIEW": return previewImageTitle;
            case "TCODE_PROPERTIES_APPLICATION": return applicationTitle;
            case "TCODE_SETTINGS_PLUGINLIST": return pluginListTitle;
            case "TCODE_SETTINGS_UNITSANDTOLS":
            case "TCODE_UNIT_AND_TOLERANCES": return unitsTolsTitle;
            case "TCODE_SETTINGS_RENDERMESH": return renderMeshSettingsTitle;
            case "TCODE_SETTINGS_ANALYSISMESH": return analysisMeshTitle;
            case "TCODE_SETTINGS_ANNOTATION":
            case "TCODE_ANNOTATION_SETTINGS":
                return annotationSettingsTitle;
            case "TCODE_SETTINGS_NAMED_CPLANE_LIST": return namedCPlaneSettingsTitle;
            case "TCODE_SETTINGS_NAMED_VIEW_LIST": return namedViewSettingsTitle;
            case "TCODE_SETTINGS_VIEW_LIST": return viewListTitle;
            case "TCODE_SETTINGS_CURRENT_MATERIAL_INDEX": return currentMaterialIndexTitle;
            case "TCODE_SETTINGS_CURRENT_COLOR": return currentColorIndexTitle;
            case "TCODE_SETTINGS_RENDER": return renderSettingsTitle;
            case "TCODE_SETTINGS_GRID_DEFAULTS": return gridDefaultsSettingsTitle;
            case "TCODE_SETTINGS_ATTRIBUTES": return attributesTitle;

            // Objects
            case "TCODE_LINEAR_DIMENSION": return dimLinearTitle;
            case "TCODE_ANGULAR_DIMENSION": return dimOrdinateTitle;
            case "TCODE_RADIAL_DIMENSION": return dimRadialTitle;
            // Layer and light legacy names reuse the record titles rather than having their own,
            // so "TCODE_RH_SPOTLIGHT" shows as "Light" and each of the three obsolete layer names
            // shows as "Layer".
            case "TCODE_LAYER_OBSELETE_1":
            case "TCODE_LAYER_OBSELETE_2":
            case "TCODE_LAYER_OBSELETE_3": return layerTitle;
            case "TCODE_RH_SPOTLIGHT": return lightTitle;
            case "TCODE_MESH_OBJECT":
            case "TCODE_OLD_FULLMESH": return meshTitle;
            case "TCODE_RH_POINT": return pointTitle;
            case "TCODE_TEXT_BLOCK": return textTitle;
            case "TCODE_RHINOIO_OBJECT_BREP": return bRepTitle;
            case "TCODE_RHINOIO_OBJECT_NURBS_CURVE": return nurbsCurveTitle;
            case "TCODE_NAMED_VIEW": return namedViewTitle;
            case "TCODE_VIEWPORT": return viewportTitle;
            case "TCODE_LEGACY_FAC": return legacyFaceTitle;
            case "TCODE_LEGACY_CRV": return legacyCurveTitle;

            // The fallback returns the input itself, so null yields null and an unknown name is
            // shown raw. TitleForTcode instead returns an empty string for unknown codes.
            default: return tcodeString;
        }
    }

    /// <summary>
    /// Value-based title lookup that uses the bare constant names brought in by the using static
    /// directive at the top. It has no default branch: any value not listed leaves the switch and
    /// reaches the empty-string return. A caller that wants the raw-name fallback can pass
    /// ToTcodeString(tcode) to TitleForTcodeString instead.
    /// </summary>
    public static string TitleForTcode(uint tcode)
    {
        // As in ModelComponentTypeForTcode, each case value must be unique, so TCODE_LAYER and
        // TCODE_LAYER_RECORD, which share a title, are separate constants with different values.
        switch (tcode)
        {
            // Primary Tables
            case TCODE_PROPERTIES_TABLE:
                return propertiesTableTitle;
            case TCODE_SETTINGS_TABLE:
                return settingsTableTitle;

            case TCODE_BITMAP_TABLE:
                return embeddedImageTableTitle;
            case TCODE_TEXTURE_MAPPING_TABLE:
                return textureMappingTableTitle;
            case TCODE_MATERIAL_TABLE:
                return materialsTableTitle;
            case TCODE_LINETYPE_TABLE:
                return linetypeTableTitle;
            case TCODE_LAYER_TABLE:
                return layerTableTitle;
            case TCODE_GROUP_TABLE:
                return groupTableTitle;
            case TCODE_FONT_TABLE:
                return fontTableTitle;
            case TCODE_DIMSTYLE_TABLE:
                return dimStyleTableTitle;
            case TCODE_LIGHT_TABLE:
                return lightTableTitle;
            case TCODE_HATCHPATTERN_TABLE:
                return hatchPatternTableTitle;
            case TCODE_INSTANCE_DEFINITION_TABLE:
                return instanceDefinitionTableTitle;
            case TCODE_OBJECT_TABLE:
                return objectTableTitle;
            case TCODE_HISTORYRECORD_TABLE:
                return historyRecordTableTitle;
            case TCODE_USER_TABLE:
                return modelUserDataTableTitle;

            // Records
            case TCODE_BITMAP_RECORD:
                return embeddedImageTitle;
            case TCODE_TEXTURE_MAPPING_RECORD:
                return textureMappingTitle;
            case TCODE_MATERIAL_RECORD:
                return materialTitle;
            case TCODE_LINETYPE_RECORD:
                return linetypeTitle;
            case TCODE_LAYER_RECORD:
            case TCODE_LAYER:
                return layerTitle;
            case TCODE_GROUP_RECORD:
                return groupTitle;
            case TCODE_FONT_RECORD:
                return fontTitle;
            case TCODE_DIMSTYLE_RECORD:
                return dimStyleTitle;
            case TCODE_LIGHT_RECORD:
                return lightTitle;
            case TCODE_HATCHPATTERN_RECORD:
                return hatchPatternTitle;
            case TCODE_INSTANCE_DEFINITION_RECORD:
                return instanceDefinitionTitle;
            case TCODE_OBJECT_RECORD:
                return objectTitle;
            case TCODE_HISTORYRECORD_RECORD:
                return historyRecordTitle;
            case TCODE_USER_RECORD:
                return modelUserDataTitle;
            case TCODE_VIEW_RECORD:
                return viewTitle;
            // obsolete
            case TCODE_OBSOLETE_LAYERSET_RECORD:
                return obsoleteLayerSetTitle;
            // Case order has no effect in a C# switch on constants, so placing the obsolete table
            // after the records changes nothing; it still gets the plural table title.
            case TCODE_OBSOLETE_LAYERSET_TABLE:
                return obsoleteLayerSetTableTitle;

            // Settings
            case TCODE_PROPERTIES_REVISIONHISTORY:
                return revisionHistoryTitle;
            case TCODE_PROPERTIES_NOTES:
            case TCODE_NOTES:
                return notesTitle;
            case TCODE_PROPERTIES_PREVIEWIMAGE:
            case TCODE_PROPERTIES_COMPRESSED_PREVIEWIMAGE:
            case TCODE_BITMAPPREVIEW:
                return previewImageTitle;
            case TCODE_PROPERTIES_APPLICATION:
                return applicationTitle;
            case TCODE_SETTINGS_PLUGINLIST:
                return pluginListTitle;
            case TCODE_SETTINGS_UNITSANDTOLS:
            case TCODE_UNIT_AND_TOLERANCES:
                return unitsTolsTitle;
            case TCODE_SETTINGS_RENDERMESH:
                return renderMeshSettingsTitle;
            case TCODE_SETTINGS_ANALYSISMESH:
                return analysisMeshTitle;
            case TCODE_SETTINGS_ANNOTATION:
            case TCODE_ANNOTATION_SETTINGS:
                return annotationSettingsTitle;
            case TCODE_SETTINGS_NAMED_CPLANE_LIST:
                return namedCPlaneSettingsTitle;
            case TCODE_SETTINGS_NAMED_VIEW_LIST:
                return namedViewSettingsTitle;
            case TCODE_SETTINGS_VIEW_LIST:
                return viewListTitle;
            case TCODE_SETTINGS_CURRENT_MATERIAL_INDEX:
                return currentMaterialIndexTitle;
            case TCODE_SETTINGS_CURRENT_COLOR:
                return currentColorIndexTitle;
            case TCODE_SETTINGS_RENDER:
                return renderSettingsTitle;
            case TCODE_SETTINGS_GRID_DEFAULTS:
                return gridDefaultsSettingsTitle;
            case TCODE_SETTINGS_ATTRIBUTES:
                return attributesTitle;
        }

        // Reached only when no case matched, because every case above returns directly.
        return "";
    }

    /// <summary>
    /// Property chunk names, five entries, joined with the other Matchable lists into
    /// MatchableTcodes below. Each one also has a title case in both title methods.
    /// </summary>
    public static readonly List<string> MatchablePropertiesTcodes = new List<string>()
    {
        "TCODE_PROPERTIES_REVISIONHISTORY",
        "TCODE_PROPERTIES_NOTES",
        "TCODE_PROPERTIES_PREVIEWIMAGE",
        "TCODE_PROPERTIES_COMPRESSED_PREVIEWIMAGE",
        "TCODE_PROPERTIES_APPLICATION"
    };
    /// <summary>
    /// Settings chunk names, thirteen entries, each with a settings title in both
    /// TitleForTcodeString and TitleForTcode.
    /// </summary>
    public static readonly List<string> MatchableSettingsTcodes = new List<string>()
    {
        "TCODE_SETTINGS_PLUGINLIST",
        "TCODE_SETTINGS_UNITSANDTOLS",
        "TCODE_SETTINGS_RENDERMESH",
        "TCODE_SETTINGS_ANALYSISMESH",
        "TCODE_SETTINGS_ANNOTATION",
        "TCODE_SETTINGS_NAMED_CPLANE_LIST",
        "TCODE_SETTINGS_NAMED_VIEW_LIST",
        "TCODE_SETTINGS_VIEW_LIST",
        "TCODE_SETTINGS_CURRENT_MATERIAL_INDEX",
        "TCODE_SETTINGS_CURRENT_COLOR",
        "TCODE_SETTINGS_RENDER",
        "TCODE_SETTINGS_GRID_DEFAULTS",
        "TCODE_SETTINGS_ATTRIBUTES"
    };
    /// <summary>
    /// Top-level table chunk names, nineteen entries; TitleForTcodeString gives every one a title
    /// containing "Table".
    /// </summary>
    public static readonly List<string> MatchableTableTcodes = new List<string>()
    {
        "TCODE_PROPERTIES_TABLE",
        "TCODE_SETTINGS_TABLE",
        "TCODE_BITMAP_TABLE",
        "TCODE_DIMSTYLE_TABLE",
        "TCODE_FONT_TABLE",
        "TCODE_GROUP_TABLE",
        "TCODE_HATCHPATTERN_TABLE",
        "TCODE_HISTORYRECORD_TABLE",
        "TCODE_INSTANCE_DEFINITION_TABLE",
        "TCODE_LAYER_TABLE",
        "TCODE_LIGHT_TABLE",
        "TCODE_LINETYPE_TABLE",
        "TCODE_MARKUP_TABLE",
        "TCODE_MATERIAL_TABLE",
        "TCODE_OBJECT_TABLE",
        "TCODE_SECTION_STYLE_TABLE",
        "TCODE_TEXTURE_MAPPING_TABLE",
        "TCODE_USER_TABLE",
        "TCODE_OBSOLETE_LAYERSET_TABLE"
    };
    /// <summary>
    /// Record chunk names, eighteen entries. They are the singular counterparts of the tables above
    /// except the properties and settings tables, which have no record here. TCODE_VIEW_RECORD is
    /// added, with no matching table entry.
    /// </summary>
    public static readonly List<string> MatchableRecordTcodes = new List<string>()
    {
        "TCODE_BITMAP_RECORD",
        "TCODE_DIMSTYLE_RECORD",
        "TCODE_FONT_RECORD",
        "TCODE_GROUP_RECORD",
        "TCODE_HATCHPATTERN_RECORD",
        "TCODE_HISTORYRECORD_RECORD",
        "TCODE_INSTANCE_DEFINITION_RECORD",
        "TCODE_LAYER_RECORD",
        "TCODE_LIGHT_RECORD",
        "TCODE_LINETYPE_RECORD",
        "TCODE_MARKUP_RECORD",
        "TCODE_MATERIAL_RECORD",
        "TCODE_OBJECT_RECORD",
        "TCODE_OBSOLETE_LAYERSET_RECORD",
        "TCODE_SECTION_STYLE_RECORD",
        "TCODE_TEXTURE_MAPPING_RECORD",
        "TCODE_USER_RECORD",
        "TCODE_VIEW_RECORD"
    };
    /// <summary>
    /// Static readonly fields are initialized in textual order, so this field must stay below the
    /// four lists it reads. Moved above them, Concat would receive null and the type initializer
    /// would throw. ToList copies the names once, 55 in table, record, property, settings order, so
    /// later changes to the source lists do not appear here. Every name it holds has its own case
    /// in TitleForTcodeString.
    /// </summary>
    public static readonly List<string> MatchableTcodes = MatchableTableTcodes
        .Concat(MatchableRecordTcodes)
        .Concat(MatchablePropertiesTcodes)
        .Concat(MatchableSettingsTcodes).ToList();
    /// <summary>
    /// A separate flat list, not part of MatchableTcodes, holding annotation, RhinoIO object,
    /// legacy geometry, mesh, view, layer and dictionary codes. Most have no case in
    /// TitleForTcodeString and display as their raw name. A few, such as "TCODE_NOTES" and
    /// "TCODE_MESH_OBJECT", get a shared title.
    /// </summary>
    public static readonly List<string> MatchableTcodesV1 = new List<string>()
    {
        "TCODE_ANNOTATION_SETTINGS",
        "TCODE_TEXT_BLOCK",
        "TCODE_ANNOTATION_LEADER",
        "TCODE_LINEAR_DIMENSION",
        "TCODE_ANGULAR_DIMENSION",
        "TCODE_RADIAL_DIMENSION",
        "TCODE_RHINOIO_OBJECT_NURBS_CURVE",
        "TCODE_RHINOIO_OBJECT_NURBS_SURFACE",
        "TCODE_RHINOIO_OBJECT_BREP",
        "TCODE_RHINOIO_OBJECT_DATA",
        "TCODE_RHINOIO_OBJECT_END",
        "TCODE_LEGACY_ASM",
        "TCODE_LEGACY_PRT",
        "TCODE_LEGACY_SHL",
        "TCODE_LEGACY_FAC",
        "TCODE_LEGACY_BND",
        "TCODE_LEGACY_TRM",
        "TCODE_LEGACY_SRF",
        "TCODE_LEGACY_CRV",
        "TCODE_LEGACY_SPL",
        "TCODE_LEGACY_PNT",
        "TCODE_STUFF",
        "TCODE_LEGACY_ASMSTUFF",
        "TCODE_LEGACY_PRTSTUFF",
        "TCODE_LEGACY_SHLSTUFF",
        "TCODE_LEGACY_FACSTUFF",
        "TCODE_LEGACY_BNDSTUFF",
        "TCODE_LEGACY_TRMSTUFF",
        "TCODE_LEGACY_SRFSTUFF",
        "TCODE_LEGACY_CRVSTUFF",
        "TCODE_LEGACY_SPLSTUFF",
        "TCODE_LEGACY_PNTSTUFF",
        "TCODE_RH_POINT",
        "TCODE_RH_SPOTLIGHT",
        "TCODE_OLD_RH_TRIMESH",
        "TCODE_OLD_MESH_VERTEX_NORMALS",
        "TCODE_OLD_MESH_UV",
        "TCODE_OLD_FULLMESH",
        "TCODE_MESH_OBJECT",
        "TCODE_COMPRESSED_MESH_GEOMETRY",
        "TCODE_ANALYSIS_MESH",
        "TCODE_NAME",
        "TCODE_VIEW",
        "TCODE_CPLANE",
        "TCODE_NAMED_CPLANE",
        "TCODE_NAMED_VIEW",
        "TCODE_VIEWPORT",
        "TCODE_SHOWGRID",
        "TCODE_SHOWGRIDAXES",
        "TCODE_SHOWWORLDAXES",
        "TCODE_VIEWPORT_POSITION",
        "TCODE_VIEWPORT_TRACEINFO",
        "TCODE_SNAPSIZE",
        "TCODE_NEAR_CLIP_PLANE",
        "TCODE_HIDE_TRACE",
        "TCODE_NOTES",
        "TCODE_UNIT_AND_TOLERANCES",
        "TCODE_MAXIMIZED_VIEWPORT",
        "TCODE_VIEWPORT_WALLPAPER",
        "TCODE_SUMMARY",
        "TCODE_BITMAPPREVIEW",
        "TCODE_VIEWPORT_DISPLAY_MODE",
        "TCODE_LAYERTABLE",
        "TCODE_LAYERREF",
        "TCODE_XDATA",
        "TCODE_RGB",
        "TCODE_TEXTUREMAP",
        "TCODE_BUMPMAP",
        "TCODE_TRANSPARENCY",
        "TCODE_DISP_AM_RESOLUTION",
        "TCODE_RGBDISPLAY",
        "TCODE_RENDER_MATERIAL_ID",
        "TCODE_LAYER",
        "TCODE_LAYER_OBSELETE_1",
        "TCODE_LAYER_OBSELETE_2",
        "TCODE_LAYER_OBSELETE_3",
        "TCODE_LAYERON",
        "TCODE_LAYERTHAWED",
        "TCODE_LAYERLOCKED",
        "TCODE_LAYERVISIBLE",
        "TCODE_LAYERPICKABLE",
        "TCODE_LAYERSNAPABLE",
        "TCODE_LAYERRENDERABLE",
        "TCODE_LAYERSTATE",
        "TCODE_LAYERINDEX",
        "TCODE_LAYERMATERIALINDEX",
        "TCODE_RENDERMESHPARAMS",
        "TCODE_DISP_CPLINES",
        "TCODE_DISP_MAXLENGTH",
        "TCODE_CURRENTLAYER",

        "TCODE_LAYERNAME",

        "TCODE_LEGACY_TOL_FIT",
        "TCODE_LEGACY_TOL_ANGLE",
        "TCODE_DICTIONARY",
        "TCODE_DICTIONARY_ID",
        "TCODE_DICTIONARY_ENTRY",
        "TCODE_DICTIONARY_END"
    };
}
