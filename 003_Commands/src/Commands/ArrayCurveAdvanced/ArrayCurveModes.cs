// The same declarations stand in RhinoAppCommands.cs, which waits for the plug-in class; this file goes when that one comes in.
using System;

namespace Commands.Commands.ArrayCurveAdvanced
{

	/// <summary>
	/// Unset is 0, so a field that was never assigned reads as Unset.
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

	public enum ArrayCurveStrictSpacingAxis
	{
		Auto,
		X,
		Y,
		Z
	}


}
