// Stands in for QWhale.Editor.TextSource.NavigateOptions, the editor's caret navigation flags.
namespace QWhale.Editor.TextSource
{
    [System.Flags]
    public enum NavigateOptions
    {
        Default = 0
    }
}
