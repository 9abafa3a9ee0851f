// Stands in for QWhale.Editor.DrawState, which part of the editor a custom draw call paints.
namespace QWhale.Editor
{
    public enum DrawState
    {
        Foreground
    }
}
