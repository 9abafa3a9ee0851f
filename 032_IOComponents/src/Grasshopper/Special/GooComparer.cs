/*
 * Sorts Grasshopper goo values, with null first, then by the full name of each value's runtime
 * type. Values of the same type are compared through a generic IComparable<T>, a structure path,
 * quick-cast, a plain IComparable or, last, their unwrapped script values. The IsComparable(goo)
 * helper reports whether a value falls into one of these cases.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;

namespace Grasshopper.Special
{
  readonly struct GooComparer : IComparer<IGH_Goo>
  {
    /// <summary>
    /// A null type yields false, so a null goo at 246 reaches 251 and also yields false.
    /// </summary>
    static bool IsComparable(Type type) => type != null
      && type.GetInterfaces().Any(i => i.IsGenericType
        && i.GetGenericTypeDefinition() == typeof(IComparable<>));

    public static bool IsComparable(IGH_Goo goo)
    {
      var type = goo?.GetType();
      if (IsComparable(type) || goo is IGH_GeometricGoo || goo is IGH_QuickCast
        || goo is GH_StructurePath || goo is GH_Culture || goo is IComparable)
        return true;

      var variable = goo?.ScriptVariable();
      return variable != null
        && (IsComparable(variable.GetType()) || variable is IComparable || variable is ValueType);
    }

    public int Compare(IGH_Goo x, IGH_Goo y)
    {
      if (ReferenceEquals(x, y))
        return 0;

      if (x == null)
        return -1;

      if (y == null)
        return 1;

      var xtype = x.GetType();
      var ytype = y.GetType();
      // Values of different types never reach the comparisons below, so each type forms its own
      // block in the sort.
      var result = xtype.FullName.CompareTo(ytype.FullName);

      if (result == 0)
      {
        // use dynamic
        if (IsComparable(xtype))
          return ((dynamic)x).CompareTo((dynamic)y);
        
        if (x is GH_StructurePath xpath && y is GH_StructurePath ypath)
          return xpath.Value.CompareTo(ypath.Value);

        if (x is IGH_QuickCast xcast && y is IGH_QuickCast ycast)
          return xcast.QC_CompareTo(ycast);

        if (x is IComparable xcomp && y is IComparable ycomp)
          return xcomp.CompareTo(ycomp);

        // Last resort. If either script value is null, control falls to 295 and returns result,
        // which is 0 here.
        var xscript = x.ScriptVariable();
        if (xscript != null)
        {
          var yscript = y.ScriptVariable();
          if (yscript != null)
            return ScriptVariableCompare(xscript, yscript);
        }
      }

      return result;
    }

    /// <summary>
    /// Uses the same null and type-name scheme as Compare, but only the two IComparable forms are
    /// tried.
    /// </summary>
    static int ScriptVariableCompare(object x, object y)
    {
      if (ReferenceEquals(x, y))
        return 0;

      if (x == null)
        return -1;

      if (y == null)
        return 1;

      var xtype = x.GetType();
      var ytype = y.GetType();
      var result = xtype.FullName.CompareTo(ytype.FullName);

      if (result == 0)
      {
        // use dynamic
        if (IsComparable(xtype))
          return ((dynamic)x).CompareTo((dynamic)y);
        
        if (x is IComparable xcomp && y is IComparable ycomp)
          return xcomp.CompareTo(ycomp);
      }

      return result;
    }
  }
}
