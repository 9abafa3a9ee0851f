/*
 * Event data that carries three independent booleans for a surface fillet update: rail fit, retrim
 * and recalculation. The constructor sets them in that order, and their public setters allow
 * changes afterwards.
 */
using System;
namespace Commands.Commands.SurfaceFillets
{
    public class SurfaceFilletUpdateEventArgs : EventArgs
    {
        public bool RailFitNeeded { get; set; }
        public bool RetrimNeeded { get; set; }
        public bool RecalcNeeded { get; set; }
        public SurfaceFilletUpdateEventArgs(bool railFitNeeded, bool retrimNeeded, bool recalcNeeded)
        {
            RailFitNeeded = railFitNeeded;
            RetrimNeeded = retrimNeeded;
            RecalcNeeded = recalcNeeded;
        }
    }
}
