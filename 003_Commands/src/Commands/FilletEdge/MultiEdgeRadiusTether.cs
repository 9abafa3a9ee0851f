/*
 * Groups BrepEdgeTether objects into one tether set with a single Radius, and lets edges be
 * toggled in and out of the set. An edge is identified by its Brep plus its component index and
 * type. FindTether performs this match, and both Contains and Toggle rely on it.
 */
namespace Commands.Commands.FilletEdge
{
    using Rhino.Geometry;
    using Rhino.UI.Tether;
    using System.Linq;
    internal class MultiEdgeRadiusTether : MultiTether 
    {
        double m_radius;
        /// <summary>
        /// returns -1 if not found
        /// </summary>
        /// <param name="edge"></param>
        /// <returns></returns>
        int FindTether(BrepEdge edge)
        {
            // A linear scan that skips tethers which are not BrepEdgeTether and returns the
            // position of the first match.
            for(int i = 0; i <Tethers.Count;i++)
            {
                if (Tethers[i] is BrepEdgeTether) 
                {
                    var edgeTether = (BrepEdgeTether)Tethers[i];
                    if( edgeTether.Edge.Brep == edge.Brep) { 
                        if(edgeTether.Edge.ComponentIndex().Index == edge.ComponentIndex().Index)
                        {
                            if(edgeTether.Edge.ComponentIndex().ComponentIndexType == edge.ComponentIndex().ComponentIndexType)
                            {
                                return i;
                            }
                        }
                    }
                }
            }
            return -1;
        }
        public bool Contains(BrepEdge edge)
        {
            if(FindTether(edge) > -1)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// A tethered edge is removed and an untethered one is added, so two calls with the same
        /// edge leave the set as it was.
        /// </summary>
        public void Toggle(BrepEdge edge)
        {
            int index = FindTether(edge);
            if (index > -1)
            {
                Tethers.RemoveAt(index);
                return;
            }
            var edgeTether = new BrepEdgeTether(edge);
            edgeTether.TetherVectorScale = 0.1;
            Tethers.Add( edgeTether);
        }

        public double Radius
        {
            get { return m_radius;  }
            set { SetProperty(value, ref m_radius); }
        }
    }
}
