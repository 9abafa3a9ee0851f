// Stands in for QWhale.Editor.SelectionOptions, the editor's selection flags.
namespace QWhale.Editor
{
    [System.Flags]
    public enum SelectionOptions
    {
        SelectionRegions = 1,
        PrimarySelection = 2,
        MultiSelection = 4,
        DragDrop = 8,
        AllowAltDrag = 16,
        OvertypeCaret = 32
    }
}
