// Stands in for QWhale.Common.EditBorderStyle, the border styles of the code editor control.
namespace QWhale.Common
{
    public enum EditBorderStyle
    {
        None
    }
}
