// Stands in for QWhale.Editor.DrawStage, the stage of a custom draw call.
namespace QWhale.Editor
{
    public enum DrawStage
    {
        PreScan
    }
}
