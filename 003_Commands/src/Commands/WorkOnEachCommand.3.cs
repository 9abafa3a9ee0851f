using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI.Gumball;
using Rhino.UI.Internal;

namespace Commands.Commands
{
    /// <summary>
    /// Work on each of the selected objects or points.
    /// </summary>
    public partial class WorkOnEachCommand : Command
    {
        /// <summary>
        /// Anchor used for each selected entity.
        /// </summary>
        internal enum PeculiarPointType
        {
            /// <summary>
            /// BoundingBoxMiddleCenter is the fallback for every anchor type that cannot be
            /// computed.
            /// </summary>
            BoundingBoxMiddleCenter,
            BoundingBoxBottomCenter,
            AnyBoundingBoxPoint,
            GumballAnchor,
            Centroid
        }
    }
}
