/*
 * Holds the data that ties an object made by the advanced curve array back to its sources. It
 * keeps references to the curve, orientation geometry, block definition and source object, the UI
 * parameters as JSON, indices, the original transform, and an optional snapshot of display
 * attributes. The data lives on object attributes, is found again with TryGet, is saved with the
 * document and is copied on duplication. Write always emits the version 7 layout. Read follows the
 * same field order and gates later fields on the stored version, so older archives still load.
 */
using System;
using System.Runtime.InteropServices;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.DocObjects.Custom;
using Rhino.Geometry;
using Rhino.Collections;
using Rhino.FileIO;

namespace Commands.Commands.ArrayCurveAdvanced
{
    /// <summary>
    /// Snapshot of an object's layer, color, linetype, plot, section style and material attributes
    /// as plain numbers. Colors are packed as ARGB ints and enum sources are cast to int.
    /// </summary>
    internal struct ArrayCurveTrackedAttributes
    {
        public int Layer;
        public int Color;
        public int ColorSource;
        public int Linetype;
        public int LinetypeSource;
        public double LinetypeScale;
        public int PlotColor;
        public int PlotColorSource;
        public double PlotWeight;
        public int PlotWeightSource;
        public int SectionStyle;
        public int MaterialSource;
        public int MaterialIndex;

        public static ArrayCurveTrackedAttributes From(ObjectAttributes a) => new ArrayCurveTrackedAttributes
        {
            Layer = a.LayerIndex,
            Color = a.ObjectColor.ToArgb(),
            ColorSource = (int)a.ColorSource,
            Linetype = a.LinetypeIndex,
            LinetypeSource = (int)a.LinetypeSource,
            LinetypeScale = a.LinetypePatternScale,
            PlotColor = a.PlotColor.ToArgb(),
            PlotColorSource = (int)a.PlotColorSource,
            PlotWeight = a.PlotWeight,
            PlotWeightSource = (int)a.PlotWeightSource,
            SectionStyle = a.SectionStyleIndex,
            MaterialSource = (int)a.MaterialSource,
            MaterialIndex = a.MaterialIndex,
        };

        /// <summary>
        /// The field order here must match Read exactly, because the archive stores values without
        /// names.
        /// </summary>
        public void Write(BinaryArchiveWriter archive)
        {
            archive.WriteInt(Layer);
            archive.WriteInt(Color);
            archive.WriteInt(ColorSource);
            archive.WriteInt(Linetype);
            archive.WriteInt(LinetypeSource);
            archive.WriteDouble(LinetypeScale);
            archive.WriteInt(PlotColor);
            archive.WriteInt(PlotColorSource);
            archive.WriteDouble(PlotWeight);
            archive.WriteInt(PlotWeightSource);
            archive.WriteInt(SectionStyle);
            archive.WriteInt(MaterialSource);
            archive.WriteInt(MaterialIndex);
        }
        public static ArrayCurveTrackedAttributes Read(BinaryArchiveReader archive) => new ArrayCurveTrackedAttributes
        {
            Layer = archive.ReadInt(),
            Color = archive.ReadInt(),
            ColorSource = archive.ReadInt(),
            Linetype = archive.ReadInt(),
            LinetypeSource = archive.ReadInt(),
            LinetypeScale = archive.ReadDouble(),
            PlotColor = archive.ReadInt(),
            PlotColorSource = archive.ReadInt(),
            PlotWeight = archive.ReadDouble(),
            PlotWeightSource = archive.ReadInt(),
            SectionStyle = archive.ReadInt(),
            MaterialSource = archive.ReadInt(),
            MaterialIndex = archive.ReadInt(),
        };
    }

    /// <summary>
    /// This class Guid identifies the user data type in saved archives, so changing it would stop
    /// existing data from matching this class.
    /// </summary>
    [System.Runtime.InteropServices.Guid("B8D9C2D7-9A18-4A5D-9E4B-0B93B8F7D8EF")]
    public sealed class ArrayCurveAdvancedUserData : UserData
    {
        /// <summary>
        /// Read branches on stored versions below this number to load older layouts.
        /// </summary>
        public const int CurrentVersion = 7;

        /// <summary>
        /// Holds CurrentVersion for new instances and, after Read, the version found in the
        /// archive.
        /// </summary>
        public int Version
        {
            get;
            set;
        } = CurrentVersion;
        public Guid CommandInstance
        {
            get;
            set;
        } = Guid.Empty;

        public Guid SelfId
        {
            get;
            set;
        } = Guid.Empty;

        // ---- 復元用参照 ----
        /// <summary> ドキュメント内の element curve のid. </summary>
        public Guid CurveId
        {
            get;
            set;
        } = Guid.Empty;

        public string CurveComponentsEncoded
        {
            get;
            set;
        } = string.Empty;

        /// <summary> 方向ジオメトリ. </summary>
        public Guid OrientationGeometryId
        {
            get;
            set;
        } = Guid.Empty;

        /// <summary> Blockモード時のインスタンス定義参照. </summary>
        public Guid BlockDefinitionId
        {
            get;
            set;
        } = Guid.Empty;

        public Guid SourceObjectId
        {
            get;
            set;
        } = Guid.Empty;
        /// <summary> UIパラメータ（JSON）. </summary>
        public string ParametersJson
        {
            get;
            set;
        } = string.Empty;

        public bool WasBlockMode
        {
            get;
            set;
        }
        public Transform OriginalTransform
        {
            get;
            set; 
        } = Transform.Identity;
        /// <summary>
        /// Defaults to -1, as MemberIndex does, while no index has been set.
        /// </summary>
        public int SourceIndex
        {
            get;
            set;
        } = -1;
        public int MemberIndex
        {
            get;
            set;
        } = -1;
        public bool HasBaseline
        {
            get;
            set;
        }
        /// <summary>
        /// Meaningful only when HasBaseline is true; Write skips it otherwise.
        /// </summary>
        internal ArrayCurveTrackedAttributes Baseline
        {
            get; set;
        }
        /// <summary>
        /// Returns null when the object or its attributes are null, or when no data of this type is
        /// attached.
        /// </summary>
        public static ArrayCurveAdvancedUserData TryGet(RhinoObject obj)
        {
            if (obj == null || obj.Attributes == null)
            {
                return null;
            }
            return obj.Attributes.UserData.Find(typeof(ArrayCurveAdvancedUserData)) as ArrayCurveAdvancedUserData;
        }

        /// <summary>
        /// Always true, so the data is saved along with the document.
        /// </summary>
        public override bool ShouldWrite => true;

        /// <summary>
        /// Writes CurrentVersion rather than the Version property, so data read from an old archive
        /// is saved again in the version 7 layout.
        /// </summary>
        protected override bool Write(BinaryArchiveWriter archive)
        {
            archive.WriteInt(CurrentVersion);
            archive.WriteGuid(CommandInstance);
            archive.WriteString(ParametersJson ?? string.Empty);
            archive.WriteGuid(CurveId);
            archive.WriteGuid(OrientationGeometryId);
            archive.WriteGuid(BlockDefinitionId);
            archive.WriteGuid(SourceObjectId);
            archive.WriteBool(WasBlockMode);
            archive.WriteTransform(OriginalTransform);
            archive.WriteInt(SourceIndex);
            archive.WriteInt(MemberIndex);
            archive.WriteBool(HasBaseline);
            if (HasBaseline)
            {
                Baseline.Write(archive);
            }
            archive.WriteGuid(SelfId);
            archive.WriteString(CurveComponentsEncoded ?? string.Empty);
            return true;
        }

        /// <summary>
        /// Fields up to MemberIndex are present in every handled version. Later fields are read
        /// only when the stored version has them, and keep their defaults otherwise.
        /// </summary>
        protected override bool Read(BinaryArchiveReader archive)
        {
            Version = archive.ReadInt();
            CommandInstance = archive.ReadGuid();
            ParametersJson = archive.ReadString();
            CurveId = archive.ReadGuid();
            OrientationGeometryId = archive.ReadGuid();
            BlockDefinitionId = archive.ReadGuid();
            SourceObjectId = archive.ReadGuid();
            WasBlockMode = archive.ReadBool();
            OriginalTransform = archive.ReadTransform();
            SourceIndex = archive.ReadInt();
            MemberIndex = archive.ReadInt();
            if (Version >= 4)
            {
                HasBaseline = archive.ReadBool();
                if (HasBaseline)
                {
                    Baseline = ArrayCurveTrackedAttributes.Read(archive);
                }
            }
            if (Version >= 5)
            {
                SelfId = archive.ReadGuid();
            }
            if (Version == 6)
            {
                // v6 は curve_idx/member_idx を先に保存していた。
                var curveIdx = archive.ReadInt();
                var memberIdx = archive.ReadInt();
                // Example: stored values 3 and 1 become "3:1", while a first value of 0 becomes an
                // empty string.
                CurveComponentsEncoded = curveIdx == 0 ? string.Empty : $"{curveIdx}:{memberIdx}";
            }
            else if (Version >= 7)
            {
                CurveComponentsEncoded = archive.ReadString();
            }
            // Called after every successful read, just as it is after duplication.
            ArrayCurveAdvancedCommand.EnsureDoubleClickWatcher();
            return true;
        }

        /// <summary>
        /// Copies every property from another instance of this class and ignores any other source
        /// type. SelfId is copied too, so a duplicate carries the same SelfId as its source.
        /// </summary>
        protected override void OnDuplicate(UserData source)
        {
            if (!(source is ArrayCurveAdvancedUserData other))
            {
                return;
            }
            Version = other.Version;
            CommandInstance = other.CommandInstance;
            ParametersJson = other.ParametersJson;
            CurveId = other.CurveId;
            CurveComponentsEncoded = other.CurveComponentsEncoded;
            OrientationGeometryId = other.OrientationGeometryId;
            BlockDefinitionId = other.BlockDefinitionId;
            SourceObjectId = other.SourceObjectId;
            WasBlockMode = other.WasBlockMode;
            OriginalTransform = other.OriginalTransform;
            SourceIndex = other.SourceIndex;
            MemberIndex = other.MemberIndex;
            HasBaseline = other.HasBaseline;
            Baseline = other.Baseline;
            SelfId = other.SelfId;
            ArrayCurveAdvancedCommand.EnsureDoubleClickWatcher();
        }

        public override string ToString() => "ArrayCurveAdvancedUserData";
    }
}
