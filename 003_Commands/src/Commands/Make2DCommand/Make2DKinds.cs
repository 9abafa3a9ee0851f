// The same declarations stand in RhinoAppCommands.cs, which waits for the plug-in class; this file goes when that one comes in.
using System;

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
		MaintainSourceLayers
	}

	enum LayoutStyle
	{
		View,
		CPlane,
		Us4View,
		Eu4View
	}

	enum JustificationStyle
	{
		LeftJustified,
		Centered
	}
}
