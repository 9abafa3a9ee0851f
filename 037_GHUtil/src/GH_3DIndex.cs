/*
 * Holds a mutable triple of integer indices that can be set, shifted and ordered by i, then j,
 * then k.
 */
using System;

namespace GH_Util
{
    
    public struct GH_3DIndex: IComparable<GH_3DIndex>
    {
    public int i, j, k;

    public GH_3DIndex( int new_i, int new_j, int new_k )
    {
        i = new_i;
        j = new_j;
        k = new_k;
    }

    public GH_3DIndex( GH_3DIndex other )
    {
        i = other.i;
        j = other.j;
        k = other.k;
    }

    public void Set( int new_i, int new_j, int new_k) 
    {
        i = new_i;
        j = new_j;
        k = new_k;
    }

    /// <summary>
    /// Offsets may be negative, and the result is not checked against any bounds.
    /// </summary>
    public void Shift( int offset_i, int offset_j, int offset_k )
    {
        i += offset_i;
        j += offset_j;
        k += offset_k;
    }

    /// <summary>
    /// Because this is explicitly implemented, it is reached only through
    /// IComparable&lt;GH_3DIndex&gt;, as generic sorting does. For example, (1,9,9) sorts before
    /// (2,0,0) because i decides first.
    /// </summary>
    int IComparable<GH_3DIndex>.CompareTo( GH_3DIndex other )
    {
        if ( i < other.i ) return (-1);
        if ( i > other.i ) return (+1);
        if ( j < other.j ) return (-1);
        if ( j > other.j ) return (+1);
        if ( k < other.k ) return (-1);
        if ( k > other.k ) return (+1);

        return 0;
    }
    

    };

}
