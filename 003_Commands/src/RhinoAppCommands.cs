/*
 * Gathers declarations shared across the commands plug-in: a static class that reaches the host's
 * native library, plus enums, a delegate and interfaces grouped by command namespace. Its methods
 * either forward their arguments to UnsafeNativeMethods or bind rhcommon_c exports directly with
 * the Cdecl calling convention. Most enums rely on implicit values counted from 0 in declaration
 * order, and a few use explicit numbers, negative values or aliases. No state is held here; each
 * declaration stands alone.
 */
using Commands.Commands;
using Rhino.Commands;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Rhino;
using Rhino.Geometry;
using Rhino.UI;
using System.ComponentModel;

// ReSharper disable NonReadonlyMemberInGetHashCode

#pragma warning disable CS0618 // Type or member is obsolete
#pragma warning disable CA1001
#pragma warning disable CA1416
#pragma warning disable CS8500
#pragma warning disable CS1591

namespace Commands
{
	/// <summary>
	/// Forwarding members pass their arguments unchanged to UnsafeNativeMethods, so parameter order
	/// must match that class's signatures.
	/// </summary>
	internal static class CommandsUnsafeNativeMethods
	{
		/// <summary>
		/// Registers six callbacks in one call; delegates marshaled to native function pointers
		/// must stay reachable from managed code while native code may call them, or the garbage
		/// collector can reclaim them.
		/// </summary>
		internal static void CRhCmnCommandsCallbacks_SetHooks(ShowBlockProperties.ShowBlockPropertiesCallback blockProperties, InsertCommand.DropFileOnRhinoCallback dropFileOnRhino, InsertCommand.GetBlockAttributeValuesCallback getBlockAttributeValues, InsertCommand.SetBlockAttributeValuesCallback setBlockAttributeValues, CommandsPlugIn.GetTextFieldCallback getTextField, UI.AnnotationStyles.StyleOptionsDialogPage.IsAnnotationStylePageDelegate isAnnotationStylePage)
			=> UnsafeNativeMethods.CRhCmnCommandsCallbacks_SetHooks(blockProperties, dropFileOnRhino, getBlockAttributeValues, setBlockAttributeValues, getTextField, isAnnotationStylePage);

		/// <summary>
		/// The bool is marshaled as a single byte (I1), and proc is a raw function pointer passed
		/// through as an IntPtr.
		/// </summary>
		[DllImport("rhcommon_c", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void RhCmn_PropertiesEditor_SetDisplayPageHook(Guid id, [MarshalAs(UnmanagedType.I1)] bool isStaticProc, IntPtr proc);

		/// <summary>
		/// Same binding style as the display-page hook, with an extra unsigned serial number placed
		/// before the id; argument order must match the native export.
		/// </summary>
		[DllImport("rhcommon_c", CallingConvention = CallingConvention.Cdecl)]
		internal static extern void RhCmn_PropertiesEditor_SetLoadPagesHook(uint docSeraialNumber, Guid id, [MarshalAs(UnmanagedType.I1)] bool isStaticProc, IntPtr proc);

		/// <summary>
		/// The host's text-only audit log of the model file at the path, written into the string holder.
		/// </summary>
		internal static bool RhCmn_Audit3dmFileLegacyLog(string path, bool listUserDataIds, IntPtr pOnWString)
			=> UnsafeNativeMethods.RhCmn_Audit3dmFileLegacyLog(path, listUserDataIds, pOnWString);
	}
}

namespace Commands.Commands.Calc.Commands
{
	/// <summary>
	/// Standard is 0, so it is the value of any unset field of this type.
	/// </summary>
	public enum CalculatorMode
	{
		Standard,
		ReversePolish
	}
}



namespace Commands.Commands
{
	/// <summary>
	/// Values run from 0 (Extract) to 6 (CopyEdges); inserting a member in the middle shifts the
	/// number of every later one.
	/// </summary>
	public enum CommandMode
	{
		Extract,

		Collapse,

		SelectFaces,

		SelectEdges,

		Border,

		CopyFaces,

		CopyEdges

	}

#nullable disable
	/// <summary>
	/// Enum that describes if the measurement lies in the good band, low band, medium band, high band or the bad band.
	/// </summary>
	enum DeviationBand
	{
		/// <summary>
		/// The deviation is good
		/// </summary>
		Good,

		/// <summary>
		/// The deviation is low
		/// </summary>
		Low,

		/// <summary>
		/// The deviation is medium
		/// </summary>
		Medium,

		/// <summary>
		/// The deviation is high
		/// </summary>
		High,

		/// <summary>
		/// The deviation is bad
		/// </summary>
		Bad
	}
#nullable restore
	/// <summary>
	/// The eleven members take implicit values 0 (Measure) through 10 (Undo) in declaration order.
	/// </summary>
	enum FitControl
	{
		Measure,
		Degree,
		CreateBeziers,
		MeetCurve,
		PullFit,
		DeleteInput,
		ShowGrips,
		EditKnots,
		Midpoints,
		AddKnots,
		Undo
	}


}

namespace Commands.Commands.ArrayCurveAdvanced
{

	/// <summary>
	/// Unset is 0 in both alignment enums, so a newly created value starts as Unset rather than a
	/// real alignment.
	/// </summary>
	public enum ArrayCurveVerticalAlignmentMode
	{
		Unset,
		Bottom,
		Center,
		Top,
		InPlace
	}

	public enum ArrayCurveHorizontalAlignmentMode
	{
		Unset,
		Left,
		Center,
		Right,
		InPlace
	}

	public enum ArrayCurveOrientationMode
	{
		Curvature,
		ZAxis,
		ObjectNormal,
		Origin,
		Stairlike,
		BetweenExisting
	}

	public enum ArrayCurveScaleMode
	{
		Uniform,
		PerAxis
	}

	public enum ArrayCurveDeformationMode
	{
		Rigid,
		Flow,
		FlowAlongSrf
	}

	public enum ArrayCurveSpacingMode
	{
		Fixed,
		Percentage
	}

	public enum ArrayCurveSpanLengthMode
	{
		CurveLength,
		Percentage
	}

	public enum ArrayCurveKinkHandlingMode
	{
		RepeatPerSegment,
		SnapAndDistribute
	}

	/// <summary>
	/// Auto is 0 and so the default; X, Y and Z are 1, 2 and 3.
	/// </summary>
	public enum ArrayCurveStrictSpacingAxis
	{
		Auto,
		X,
		Y,
		Z
	}


}

namespace Commands.Commands.Audit3dmFile
{
	/// <summary>
	/// None is 0, the default value, ahead of the three content kinds.
	/// </summary>
	public enum RenderContentKind
	{
		None,
		Material,
		Environment,
		Texture
	}

	/// <summary>
	/// NotInTable is 0, so a default value means no table; the other 16 members follow from
	/// Properties at 1 to User at 16.
	/// </summary>
	public enum ArchiveTableType
	{
		NotInTable,
		Properties,
		Settings,
		Bitmap,
		TextureMapping,
		Material,
		LineType,
		Layer,
		Group,
		Font,
		DimStyle,
		Light,
		HatchPattern,
		InstanceDefinition,
		Object,
		HistoryRecord,
		User
	}

	/// <summary>
	/// Auto is 0; the units then rise in size from Bytes at 1 to Gigabytes at 4.
	/// </summary>
	public enum SizeFormat
	{
		Auto,
		Bytes,
		Kilobytes,
		Megabytes,
		Gigabytes
	}
}

namespace Commands.Commands.Developer
{
#pragma warning disable CA1060
	/// <summary>
	/// The Cdecl attribute lets the delegate be marshaled to native code as a function pointer; it
	/// takes a point by value, writes its vector through the ref parameter and returns an int.
	/// </summary>
	[UnmanagedFunctionPointer(CallingConvention.Cdecl)]
	public delegate int ManagedVectorField(Point3d i, ref Vector3d o);
#pragma warning restore CA1060
}

namespace Commands.Commands.FilletEdge
{
	internal interface IRadiusTether
	{
		double Radius { get; set; }
	}

}

namespace Commands.Commands.GlobalEdgeContinuity
{
	/// <summary>
	/// Both = Labels + Graphs = 3, so it has both bits set and (value &amp; Labels) != 0 holds for
	/// Labels and for Both.
	/// </summary>
	[Flags]
	enum ConduitItems
	{
		Labels = 1,
		Graphs = 2,
		Both = Labels + Graphs
	}
	/// <summary>
	/// None is -1 and G0, G1, G2 are 0, 1, 2, so each value equals its continuity order and a test
	/// such as value &gt;= G1 works numerically.
	/// </summary>
	enum ContinuityType
	{
		None = -1,
		G0,
		G1,
		G2
	}

	interface IEvaluationSource
	{
		EvaluationSettingsProfile Settings { get; }

		bool UserEditable { get; }
		/// <summary>
		/// A per-property check, separate from the overall UserEditable flag.
		/// </summary>
		bool CanEdit(string propertyName);

		bool HasInput { get; }

		/// <summary>
		/// Load face details from the document.
		/// </summary>
		/// <param name="requested">The requested faces/objects.</param>
		/// <param name="primary">The primary face/brep.</param>
		/// <param name="neighbours">The neighbouring faces/breps.</param>
		/// <returns>True if successful; otherwise false</returns>
		bool TryLoadFaces(IList<Guid> requested, out List<BrepFace> primary, out List<BrepFace> neighbours);
	}

	/// <summary>
	/// Adds property-change notification and disposal to the face, its surrounding breps and the
	/// profile; UpdateRequired lets a provider ask listeners to refresh.
	/// </summary>
	interface IGECDataProvider : IConditionallyEditableProperty, INotifyPropertyChanged, IDisposable
	{
		void NotifyGECViewModelChanged(GlobalEdgeContinuityViewModel viewModel);

		Brep Face { get; }

		IList<Brep> SurroundingBrepFaces { get; }

		EvaluationSettingsProfile Profile { get; }
		event EventHandler UpdateRequired;
	}
}

namespace Commands.Commands.ImportExportSettings
{
	interface IOptionBundle
	{
		string Name { get; set; }
		string Tooltip { get; set; }
		bool Checked { get; }

	}
}

namespace Commands.Commands.Make2DCommand
{
	enum HiddenLineCurveOutputType
	{
		Unknown,
		VisibleLine,
		HiddenLine,
		VisibleTangent,
		HiddenTangent,
		VisibleCutPlane,
		HiddenCutPlane,
		VisibleSceneSilhouette,
		Annotation,
		Dot,
		Rectangle,
		Point,
		None
	}

	enum OutputProperties
	{
		FromInputObjects,
		ByOutputLayers,
		MaintainSourceLayers,
		/// <summary>The helper's name for taking the properties from the input objects.</summary>
		ByRhinoObjects = FromInputObjects
	}

	enum LayoutStyle
	{
		View,
		CPlane,
		Us4View,
		Eu4View,
		/// <summary>A perspective layout: none of the command's layout options gives it.</summary>
		Perspective
	}

	enum JustificationStyle
	{
		LeftJustified,
		Centered,
		/// <summary>The helper's name for placing the drawing's lower left corner on the base point.</summary>
		BottomLeft = LeftJustified
	}
}

namespace Commands.Commands.Patch
{
	/// <summary>
	/// The order is None -2 &lt; Internal -1 &lt; G0 0 &lt; G1 1 &lt; G2 2, so numeric comparison
	/// follows this ranking.
	/// </summary>
	enum PatchContinuity
	{
		/// <summary>
		/// No continuity set; below Internal.
		/// </summary>
		None = -2,
		Internal = -1,
		G0 = 0,
		G1 = 1,
		G2 = 2
	}
}

namespace Commands.Commands.PointCloudAnalysis
{
	public enum PointValueColorRampType
	{
		BlueGreenYellowRed,

		BlueWhiteRed,

		BrownYellow,

		Cividis,

		Dip,

		DipDirection,

		Grayscale,

		Hsv,

		HighContrast,

		Intensity
	}
}

namespace Commands.Commands.PointDeviationCommand
{
	/// <summary>
	/// Good through Bad are 0 to 4, the same numbers DeviationBand gives its like-named members,
	/// and Unknown comes after them at 5.
	/// </summary>
	enum HairColor
	{
		Good,
		Low,
		Medium,
		High,
		Bad,
		Unknown
	}

}

namespace Commands.Commands.ViewCaptureCommand
{
	/// <summary>
	/// Names give width by height, but the numbers are only positions: Viewport 0, Custom 1, then
	/// R640X480 2 up to R1920X1080 13, not pixel counts.
	/// </summary>
	enum Resolutions
	{
		Viewport,
		Custom,
		R640X480,
		R800X600,
		R1024X768,
		R1280X960,
		R1600X1200,
		R2048X1536,
		R2560X1920,
		R3200X2400,
		R852X480,
		R1280X720,
		R1366X768,
		R1920X1080
	}

	/// <summary>
	/// Pixels is 0 and so the default; the three physical units follow at 1 to 3.
	/// </summary>
	enum SizeUnit
	{
		Pixels,
		Inches,
		Millimeters,
		Centimeters
	}
}

namespace Commands.UI.AnnotationStyles
{
	enum YesNoResult
	{
		Yes,
		YesToAll,
		No,
		NoToAll,
		Cancel
	}
}

namespace Commands.UI.DocumentProperties
{
	/// <summary>
	/// OnApply and OnActivate report success as bool; RunScript takes a document and run mode and
	/// returns a command Result.
	/// </summary>
	interface IDocumentPropertiesPage
	{
		bool OnApply();
		void OnCancel();
		bool OnActivate(bool active);

		Result RunScript(RhinoDoc doc, RunMode mode);
	}
}

namespace Commands.ViewModels
{
	/// <summary>
	/// Cancel is 0, so a default value means cancel; Append and Replace are 1 and 2.
	/// </summary>
	enum NsDialogResult
	{
		Cancel,
		Append,
		Replace
	}
}
