// Stands in for QWhale.Editor.DisplayStrings, the editor's user-interface strings.
namespace QWhale.Editor
{
    public class DisplayStrings
    {
    }
}
