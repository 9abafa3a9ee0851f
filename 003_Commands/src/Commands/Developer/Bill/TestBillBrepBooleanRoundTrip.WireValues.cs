using System;
using Rhino;
using Rhino.Geometry;

namespace Commands.Commands.Developer.Bill
{
    public partial class TestBillBrepBooleanRoundTrip
    {
        // --- Wire values ---

        /// <summary>
        /// The outcome of each result crosses from the native Boolean as an integer, so the
        /// managed values must stay the ones the native side writes: 0 untouched, 1 changed.
        /// </summary>
        static void CheckWireValues(Rh74782CheckLog log)
        {
            RhinoApp.WriteLine("");
            RhinoApp.WriteLine("Outcome wire values");
            log.Check("Unchanged is 0", (int)BrepBooleanOutcome.Unchanged == 0,
                ((int)BrepBooleanOutcome.Unchanged).ToString());
            log.Check("Modified is 1", (int)BrepBooleanOutcome.Modified == 1,
                ((int)BrepBooleanOutcome.Modified).ToString());
            log.Check("no other outcome", Enum.GetValues(typeof(BrepBooleanOutcome)).Length == 2,
                $"got {Enum.GetValues(typeof(BrepBooleanOutcome)).Length}");
        }
    }
}
