// Stands in for QWhale.Editor.TextSource.IndentOptions, the editor's auto-indent flags.
namespace QWhale.Editor.TextSource
{
    [System.Flags]
    public enum IndentOptions
    {
        None = 0
    }
}
