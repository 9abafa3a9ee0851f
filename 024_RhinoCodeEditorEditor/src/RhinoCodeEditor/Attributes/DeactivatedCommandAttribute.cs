using System;

namespace RhinoCodeEditor.Attributes;

/// <summary>
/// Marks an editor command that the editor does not create.
/// </summary>
[AttributeUsage(AttributeTargets.Class, Inherited = false)]
public sealed class DeactivatedCommandAttribute : Attribute
{
}
