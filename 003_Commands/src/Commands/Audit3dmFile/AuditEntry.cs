/*
 * Describes one record found while auditing a Rhino .3dm archive: where it sits in the file, its
 * typecode, identity, flags, size and nested child records. Create builds a fresh entry from a
 * file offset and typecode. The reader then fills in the remaining public setters as it learns
 * more. Three static lookups turn an openNURBS class-name string into a ModelComponentType, an
 * ObjectType and a localized display title. A reader typically uses all three together, because
 * the mappings cover different sets of names. IsSelectableInRhino is derived from HasRhinoId and
 * ObjectType, so it only becomes meaningful after both have been set.
 */
#nullable enable
using Rhino.DocObjects;
using System;
using System.Collections.Generic;

namespace Commands.Commands.Audit3dmFile
{
    /// <summary>
    /// Mutable node of the audit tree; every property except IsSelectableInRhino has a public
    /// setter, so values can be changed at any point after Create.
    /// </summary>
    public class AuditEntry
    {
        /// <summary>
        /// Raw typecode as read from the archive; Create hands it to TcodeParser to derive both
        /// Name and ModelComponentType, so setting TCODE later does not update those two.
        /// </summary>
        public uint TCODE { get; set; }
        public ArchiveTableType ContainingTable {  get; set; }
        public string Name { get; set; }
        public Guid Id { get; set; }
        public bool HasRhinoId { get; set; }
        public int LayerIndex { get; set; }
        public ObjectType ObjectType { get; set; }
        /// <summary>
        /// Computed on each read, never stored. It is true only when the entry carries a Rhino id
        /// and its ObjectType is one of the listed geometry, annotation, block, light, detail or
        /// clip-plane kinds.
        /// </summary>
        public bool IsSelectableInRhino
        {
            get
            {
                // An entry without a Rhino id is never selectable, whatever its ObjectType.
                if (!HasRhinoId)
                    return false;
                switch (ObjectType)
                {
                    case ObjectType.Point:
                    case ObjectType.PointSet:
                    case ObjectType.Curve:
                    case ObjectType.Surface:
                    case ObjectType.Brep:
                    case ObjectType.Mesh:
                    case ObjectType.Light:
                    case ObjectType.Annotation:
                    case ObjectType.InstanceDefinition:
                    case ObjectType.InstanceReference:
                    case ObjectType.TextDot:
                    case ObjectType.Detail:
                    case ObjectType.Hatch:
                    case ObjectType.MorphControl:
                    case ObjectType.SubD:
                    case ObjectType.Cage:
                    case ObjectType.ClipPlane:
                    case ObjectType.Extrusion:
                        return true;
                    // Covers None, which Create sets by default, and AnyObject, which
                    // ObjectTypeForOpennurbsId returns for "ON_Text". An "ON_Text" entry with
                    // HasRhinoId true therefore still reports false here.
                    default:
                        return false;
                }
            }
        }
        public ModelComponentType ModelComponentType { get; set; }
        /// <summary>
        /// Signed 64-bit so sizes above 2 GB fit; Create starts it at 0 until the record's length
        /// is known.
        /// </summary>
        public long SizeInBytes { get; set; }
        /// <summary>
        /// Nested entries under this one; Create always supplies an empty list, so callers can add
        /// to it without a null check.
        /// </summary>
        public List<AuditEntry> Children { get; set; }
        public bool IsTable { get; set; }
        public bool IsValid { get; set; }
        public bool IsHidden { get; set; }
        public bool IsLocked { get; set; }
        public bool IsAttribute { get; set; }
        public bool IsGeometry { get; set; }
        public bool IsInstanceDefinition {  get; set; }
        public bool IsUserData {  get; set; }
        public string UserDataClassName { get; set; }
        public RenderContentKind RenderContentKind { get; set; }
        public string ReferencedFileName { get; set; }
        public string PluginName { get; set; }
        public Guid PluginId { get; set; }
        /// <summary>
        /// Unsigned 64-bit position in the archive where this record starts, taken unchanged from
        /// Create's argument.
        /// </summary>
        public ulong FileOffset { get; set; }
        public bool HasDetailedData { get; set; }

        /// <summary>
        /// Builds an entry with identity, title and component type derived from the typecode.
        /// Everything not listed keeps its default: HasRhinoId false, booleans such as IsTable
        /// false, strings null, and PluginId and RenderContentKind at their zero values.
        /// </summary>
        public static AuditEntry Create(ulong fileOffset, uint tcode)
        {
            return new AuditEntry
            {
                FileOffset = fileOffset,
                TCODE = tcode,
                Name = TcodeParser.TitleForTcode(tcode),
                Id = Guid.NewGuid(),
                LayerIndex = -1,
                ObjectType = ObjectType.None,
                ModelComponentType = TcodeParser.ModelComponentTypeForTcode(tcode),
                SizeInBytes = 0L,
                IsValid = true,
                IsAttribute = false,
                IsInstanceDefinition = false,
                Children = new List<AuditEntry>(),
            };
        }

        /// <summary>
        /// Case-sensitive exact match on the class-name string. Any unlisted name, including null,
        /// falls to Unset. For example, "ON_Brep" gives ModelGeometry, while "ON_DimRadial" gives
        /// Unset.
        /// </summary>
        public static ModelComponentType ModelComponentTypeForOpennurbsId(string opennurbsId)
        {
            switch (opennurbsId)
            {
                case "ON_ArcCurve":
                case "ON_Brep":
                case "TL_Brep":
                case "ON_Mesh":
                case "ON_SubD":
                case "ON_DetailView":
                case "ON_PointCloud":
                case "TL_NurbsCurve":
                case "ON_DimLinear":
                case "ON_Extrusion":
                case "ON_PolyCurve":
                case "ON_DimOrdinate":
                case "ON_Hatch":
                case "ON_Point":
                case "ON_PolylineCurve":
                    return ModelComponentType.ModelGeometry;
                case "ON_DimStyle":
                    return ModelComponentType.DimStyle;
                case "ON_Group":
                    return ModelComponentType.Group;
                case "ON_HatchPattern":
                    return ModelComponentType.HatchPattern;
                case "ON_HistoryRecord":
                    return ModelComponentType.HistoryRecord;
                case "ON_InstanceDefinition":
                    return ModelComponentType.InstanceDefinition;
                case "ON_Layer":
                    return ModelComponentType.Layer;
                case "ON_Light":
                    return ModelComponentType.RenderLight;
                case "ON_Material":
                    return ModelComponentType.Material;
                // Listed explicitly, but yields the same Unset as the default branch.
                case "ON_Text":
                    return ModelComponentType.Unset;
                default:
                    return ModelComponentType.Unset;
            }
        }

        /// <summary>
        /// Uses a different name set from ModelComponentTypeForOpennurbsId. For example, "ON_Light"
        /// is RenderLight there but Light here, and "ON_DimStyle" is DimStyle there but Annotation
        /// here. "ON_Brep" is not listed here, so it falls to None. The two results are independent
        /// and should be assigned separately.
        /// </summary>
        public static ObjectType ObjectTypeForOpennurbsId(string opennurbsId)
        {
            switch (opennurbsId)
            {
                case "ON_DimLinear":
                case "ON_DimRadial":
                case "ON_DimStyle":
                case "ON_DimOrdinate":
                case "ON_OBSOLETE_V2_AnnotationArrow":
                    return ObjectType.Annotation;
                case "ON_Light":
                    return ObjectType.Light;
                case "ON_Hatch":
                case "ON_HatchPattern":
                    return ObjectType.Hatch;
                case "ON_InstanceDefinition":
                    return ObjectType.InstanceDefinition;
                case "ON_InstanceRef":
                    return ObjectType.InstanceReference;
                case "ON_Extrusion":
                    return ObjectType.Extrusion;
                case "ON_LineCurve":
                case "ON_PolyCurve":
                case "ON_ArcCurve":
                case "ON_PolylineCurve":
                case "TL_NurbsCurve":
                    return ObjectType.Curve;
                // Markup and history records map to None, the same as unknown names, so
                // IsSelectableInRhino reports false for them.
                case "ON_Markup":
                    return ObjectType.None;
                case "ON_Mesh":
                    return ObjectType.Mesh;
                case "ON_SubD":
                    return ObjectType.SubD;
                case "ON_HistoryRecord":
                    return ObjectType.None;
                case "ON_ClippingPlaneSurface":
                    return ObjectType.ClipPlane;
                case "ON_Point":
                    return ObjectType.Point;
                case "ON_PointCloud":
                    return ObjectType.PointSet;
                case "ON_DetailView":
                    return ObjectType.Detail;
                // AnyObject is not in IsSelectableInRhino's list, so text entries are never
                // reported as selectable.
                case "ON_Text":
                    return ObjectType.AnyObject;
                case "ON_OBSOLETE_V2_TextDot":
                case "ON_TextDot":
                    return ObjectType.TextDot;
                case "ON_MorphControl":
                    return ObjectType.MorphControl;
                case "TL_Brep":
                    return ObjectType.Brep;
                default:
                    return ObjectType.None;
            }

        }
        /// <summary>
        /// Each title pairs an English string with a numeric id for LocalizeString. Being
        /// expression-bodied, each read calls LocalizeString again rather than caching the result.
        /// </summary>
        public static string ArcTitle => Rhino.UI.Localization.LocalizeString("Arc", 3456);
        public static string ClippingPlaneTitle => Rhino.UI.Localization.LocalizeString("Clipping Plane", 3457);
        public static string DetailTitle => Rhino.UI.Localization.LocalizeString("Detail", 3458);
        public static string DimLinearTitle => Rhino.UI.Localization.LocalizeString("Dim Linear", 3459);
        public static string DimOrdinateTitle => Rhino.UI.Localization.LocalizeString("Dim Ordinate", 3460);
        public static string DimStyleTitle => Rhino.UI.Localization.LocalizeString("Dim Style", 3461);
        public static string DimRadialTitle => Rhino.UI.Localization.LocalizeString("Dim Radial", 3462);
        public static string ExtrusionTitle => Rhino.UI.Localization.LocalizeString("Extrusion", 3463);
        public static string GroupTitle => Rhino.UI.Localization.LocalizeString("Group", 3464);
        public static string HatchTitle => Rhino.UI.Localization.LocalizeString("Hatch", 3465);
        public static string HatchPatternTitle => Rhino.UI.Localization.LocalizeString("Hatch Pattern", 3466);
        public static string HistoryRecordTitle => Rhino.UI.Localization.LocalizeString("History Record", 3467);
        public static string InstanceDefinitionTitle => Rhino.UI.Localization.LocalizeString("Block Definition", 3468);
        public static string InstanceTitle => Rhino.UI.Localization.LocalizeString("Block Instance", 3469);
        public static string LayerTitle => Rhino.UI.Localization.LocalizeString("Layer", 3470);
        public static string LightTitle => Rhino.UI.Localization.LocalizeString("Light", 3471);
        public static string LineTitle => Rhino.UI.Localization.LocalizeString("Line", 3472);
        public static string MarkupTitle => Rhino.UI.Localization.LocalizeString("Markup", 3473);
        public static string MaterialTitle => Rhino.UI.Localization.LocalizeString("Material", 3474);
        public static string MeshTitle => Rhino.UI.Localization.LocalizeString("Mesh", 3475);
        public static string MorphControlTitle => Rhino.UI.Localization.LocalizeString("Morph Control", 3476);
        public static string PointTitle => Rhino.UI.Localization.LocalizeString("Point", 3477);
        public static string PointCloudTitle => Rhino.UI.Localization.LocalizeString("PointCloud", 3478);
        public static string PolylineTitle => Rhino.UI.Localization.LocalizeString("Polyline", 3479);
        public static string PolycurveTitle => Rhino.UI.Localization.LocalizeString("Polycurve", 3480);
        public static string SubDTitle => Rhino.UI.Localization.LocalizeString("SubD", 3481);
        public static string TextTitle => Rhino.UI.Localization.LocalizeString("Text", 3482);
        public static string TextDotTitle => Rhino.UI.Localization.LocalizeString("Text Dot", 3483);
        public static string BRepTitle => Rhino.UI.Localization.LocalizeString("BRep", 3484);
        public static string NurbsCurveTitle => Rhino.UI.Localization.LocalizeString("NURBS Curve", 3485);
        public static string ObjectTitle => Rhino.UI.Localization.LocalizeString("Object", 3486);
        /// <summary>
        /// Maps a class-name string to one of the localized titles above; unknown names fall back
        /// to ObjectTitle.
        /// </summary>
        public static string TitleForOpennurbsId(string opennurbsId)
        {
            switch (opennurbsId)
            {
                case "ON_ArcCurve":
                    return ArcTitle;
                case "ON_ClippingPlaneSurface":
                    return ClippingPlaneTitle;
                case "ON_DetailView":
                    return DetailTitle;
                case "ON_DimLinear":
                    return DimLinearTitle;
                case "ON_DimOrdinate":
                    return DimOrdinateTitle;
                case "ON_DimStyle":
                    return DimStyleTitle;
                case "ON_DimRadial":
                    return DimRadialTitle;
                case "ON_Extrusion":
                    return ExtrusionTitle;
                case "ON_Group":
                    return GroupTitle;
                case "ON_Hatch":
                    return HatchTitle;
                case "ON_HatchPattern":
                    return HatchPatternTitle;
                case "ON_HistoryRecord":
                    return HistoryRecordTitle;
                case "ON_InstanceDefinition":
                    return InstanceDefinitionTitle;
                case "ON_InstanceRef":
                    return InstanceTitle;
                case "ON_Layer":
                    return LayerTitle;
                case "ON_Light":
                    return LightTitle;
                case "ON_LineCurve":
                    return LineTitle;
                case "ON_Markup":
                    return MarkupTitle;
                case "ON_Material":
                    return MaterialTitle;
                case "ON_Mesh":
                    return MeshTitle;
                case "ON_MorphControl":
                    return MorphControlTitle;
                case "ON_Point":
                    return PointTitle;
                case "ON_PointCloud":
                    return PointCloudTitle;
                case "ON_PolylineCurve":
                    return PolylineTitle;
                case "ON_PolyCurve":
                    return PolycurveTitle;
                case "ON_SubD":
                    return SubDTitle;
                case "ON_Text":
                    return TextTitle;
                case "ON_OBSOLETE_V2_TextDot":
                case "ON_TextDot":
                    return TextDotTitle;
                // Both Brep spellings share one title. ModelComponentTypeForOpennurbsId treats
                // them alike, but ObjectTypeForOpennurbsId does not.
                case "ON_Brep":
                case "TL_Brep":
                    return BRepTitle;
                case "TL_NurbsCurve":
                    return NurbsCurveTitle;
                // Also reached for null, because a null switch value matches no constant case, so
                // a title is always returned.
                default:
                    return ObjectTitle;
            }
        }        
    }
}
