// Stands in for QWhale.Editor.TextSource.BracesOptions, the brace matching flags.
namespace QWhale.Editor.TextSource
{
    [System.Flags]
    public enum BracesOptions
    {
        None = 0,
        Highlight = 1,
        Check = 2
    }
}
