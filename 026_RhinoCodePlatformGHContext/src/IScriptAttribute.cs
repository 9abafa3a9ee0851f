namespace RhinoCodePlatform.GH.Context
{
    /// <summary>
    /// The canvas side of a script object in the node editor: the attributes that draw it.
    /// </summary>
    public interface IScriptAttribute
    {
    }
}
