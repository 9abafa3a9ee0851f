/*
 * Declares two internal enums whose members take implicit int values counting up from zero in
 * listed order.
 */
using System.Threading.Tasks;
using Grasshopper.Kernel.Types;
using Rhino;
using Rhino.UI;
using Rhino.Geometry;
using Grasshopper.Kernel;
using GH_IO.Serialization;
using Grasshopper.Kernel.Data;

namespace IOComponents.Rhinoceros.Drafting
{
    enum ProjectionType
    {
        Parallel,
        ParallelReflected,
        Perspective
    }

    enum AttributesSource
    {
        /// <summary>
        /// As the zero value, this is what an unset AttributesSource field holds.
        /// </summary>
        ByOutputLayers,
        BySourceLayers,
        ByInputObjects
    }
}
