// Stands in for QWhale.Editor.ScrollingOptions, the editor's scrolling flags.
namespace QWhale.Editor
{
    [System.Flags]
    public enum ScrollingOptions
    {
        None = 0
    }
}
