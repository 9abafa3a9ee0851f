// The same declarations stand in RhinoAppCommands.cs, which waits for the plug-in class; this file goes when that one comes in.
using System;

namespace Commands.Commands.Audit3dmFile
{
	/// <summary>
	/// None is 0, so a field that was never assigned reads as None.
	/// </summary>
	public enum RenderContentKind
	{
		None,
		Material,
		Environment,
		Texture
	}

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

	public enum SizeFormat
	{
		Auto,
		Bytes,
		Kilobytes,
		Megabytes,
		Gigabytes
	}
}
