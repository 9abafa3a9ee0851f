/*
 * Generic predicates that accept a Rhino geometry only when it is of dimension type T1, ignoring
 * the object and component index; each closed generic type creates one shared instance in its
 * static constructor.
 */
using System;
using Grasshopper.Kernel.Types;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.Geometry;
using Rhino.UI.Gumball;

namespace Grasshopper.Getters
{
	internal partial class GH_DimensionGetter
	{
		[Serializable]
		internal sealed partial class GeometryTypeCheck<T0, T1> where T0 : GH_Dimension where T1 : Dimension
		{
			/// <summary>
			/// Only the runtime type of g decides, and a null g gives false.
			/// </summary>
			internal bool IsMatch(RhinoObject o, GeometryBase g, ComponentIndex ci)
			{
				return g is T1;
			}

			/// <summary>
			/// Runs once for each closed pair of T0 and T1, so each pair gets its own aja instance.
			/// </summary>
			static GeometryTypeCheck()
			{
				aja = new GeometryTypeCheck<T0, T1>();
			}
		}

		[Serializable]
		internal sealed partial class GeometryTypeCheckAlt<T0, T1> where T0 : GH_Dimension where T1 : Dimension
		{
			internal bool IsMatch(RhinoObject o, GeometryBase g, ComponentIndex ci)
			{
				return g is T1;
			}

			/// <summary>
			/// Same per-pair initialization as above, stored in ajd.
			/// </summary>
			static GeometryTypeCheckAlt()
			{
				ajd = new GeometryTypeCheckAlt<T0, T1>();
			}
		}
	}
}
