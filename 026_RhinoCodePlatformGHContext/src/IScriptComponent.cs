namespace RhinoCodePlatform.GH.Context
{
    /// <summary>
    /// The component side of a script object in the node editor: the active object that holds the
    /// script and its parameters.
    /// </summary>
    public interface IScriptComponent
    {
    }
}
