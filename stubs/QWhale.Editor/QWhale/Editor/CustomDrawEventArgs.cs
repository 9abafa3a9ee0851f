// Stands in for QWhale.Editor.CustomDrawEventArgs, the arguments of the editor's CustomDraw event.
using System;

namespace QWhale.Editor
{
    public class CustomDrawEventArgs : EventArgs
    {
        public DrawState DrawState { get; set; }
        public DrawStage DrawStage { get; set; }
    }
}
