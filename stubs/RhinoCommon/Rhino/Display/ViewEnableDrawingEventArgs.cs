// Stand-in for the host's data of the event raised when view drawing is switched on or off.
using System;

namespace Rhino.Display
{
  public class ViewEnableDrawingEventArgs : EventArgs
  {
    internal ViewEnableDrawingEventArgs(uint documentSerialNumber, bool drawingEnabled) { DocumentSerialNumber = documentSerialNumber; DrawingEnabled = drawingEnabled; }
    public uint DocumentSerialNumber { get; }
    public bool DrawingEnabled { get; }
  }
}
