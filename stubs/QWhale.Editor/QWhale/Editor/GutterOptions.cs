// Stands in for QWhale.Editor.GutterOptions, the gutter display flags.
namespace QWhale.Editor
{
    [System.Flags]
    public enum GutterOptions
    {
        None = 0
    }
}
