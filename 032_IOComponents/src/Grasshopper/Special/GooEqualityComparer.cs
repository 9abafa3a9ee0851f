namespace Grasshopper.Special
{
  using System;
  using System.Collections.Generic;
  using System.Linq;
  using Kernel.Data;
  using Kernel.Types;
  using Rhino.Geometry;
  using Rhinoceros;

  /// <summary>
  /// Use Grasshoper <see cref="IGH_Goo"/> as keys to other properties.
  /// </summary>
  struct GooEqualityComparer : IEqualityComparer<IGH_Goo>
  {
    /// <summary>
    /// Helper function to verify if the given type implements <see cref="IEquatable{T}"/>.
    /// </summary>
    /// <param name="type">Type to evaluate.</param>
    /// <returns>True if an "T.Equals(T)" method is implemented.</returns>
    private static bool IsEquatable(Type type)
    {
      if (type == null)
        return false;

      return type.GetInterfaces().Any(i => i.IsGenericType && i.GetGenericTypeDefinition() == typeof(IEquatable<>));
    }


    /// <summary>
    /// Decides whether a goo can be compared by value: anything Equals or GetHashCode below can
    /// handle by something other than reference identity.
    /// </summary>
    public static bool IsEquatable(IGH_Goo goo)
    {
      if (IsEquatable(goo?.GetType()))
        return true;

      if (goo is IGH_GeometricGoo || goo is IGH_QuickCast || goo is GH_StructurePath || goo is GH_Culture)
        return true;

      if (goo is IComparable)
        return true;

      var variable = goo?.ScriptVariable();
      return variable != null && (IsEquatable(variable.GetType()) || variable is IComparable || variable is ValueType);
    }



    /// <summary>
    /// Gets a value indicating whether the specified objects are equal.
    /// </summary>
    /// <param name="x">Left-hand side object.</param>
    /// <param name="y">Right-hand side object.</param>
    /// <returns>True if both object instances are considered 'equal'.</returns>
    public bool Equals(IGH_Goo x, IGH_Goo y)
    {
      // Null handling: two nulls are equal, one null never equals a non-null goo.
      if (ReferenceEquals(x, y)) return true;
      if (x == null) return false;
      if (y == null) return false;

      var xType = x.GetType();
      if (xType == null) return false;

      var yType = y.GetType();
      if (yType == null) return false;

      // If we have goos of different types we fail.
      if (xType != yType) return false;

      // If we have goos with different reference IDs we fail.
      if (x is ModelContent)
      {
        // Referenced model content compares by ReferenceID only, so two references to the same
        // object match even if their values differ.
        if (x.IsReferencedData() || y.IsReferencedData())
          return ((x as ModelContent).ReferenceID == (y as ModelContent).ReferenceID);
      }
      else if (x is IGH_GeometricGoo xg)
      {
        if (y is IGH_GeometricGoo yg && (xg.IsReferencedGeometry || yg.IsReferencedGeometry))
          return (xg.ReferenceID == yg.ReferenceID);
      }
      else if (x is GH_StructurePath xp)
      {
        if (y is GH_StructurePath yp)
          return (xp.Value == yp.Value);
      }
      else if (x is GH_Culture xc)
      {
        if (y is GH_Culture yc)
          return (xc.Value == yc.Value);
      }

      // dynamic dispatch selects the typed IEquatable<T>.Equals overload instead of object.Equals.
      if (IsEquatable(xType))
        return ((dynamic)x).Equals((dynamic)y);

      // Checks run in the same order as GetHashCode, so equal goos take the same branch there and
      // get the same hash.
      if (x is IGH_QuickCast quickx && y is IGH_QuickCast quicky)
        return quickx.QC_CompareTo(quicky) == 0;

      if (x is IComparable comparex && y is IComparable comparey)
        return comparex.CompareTo(comparey) == 0;

      var variablex = x.ScriptVariable();
      if (variablex != null)
      {
        var variabley = y.ScriptVariable();
        if (variabley != null)
          return ScriptVariableEquals(variablex, variabley);
      }

      // Goos with no comparable value are never equal, even to a same-typed copy.
      return false;
    }

    /// <summary>
    /// Compares unwrapped script values; values of different runtime types are never equal, e.g.
    /// int 1 and double 1.0.
    /// </summary>
    private static bool ScriptVariableEquals(object x, object y)
    {
      if (ReferenceEquals(x, y)) return true;
      if (x == null) return false;
      if (y == null) return false;

      var xType = x.GetType();
      var yType = y.GetType();
      
      if (xType == yType)
      {
        if (x is GeometryBase geox && y is GeometryBase geoy)
          return Rhinoceros.Model.ModelObject.ModelContentEnabler.GeometryEquals(geox, geoy);
        if (IsEquatable(xType))
          return ((dynamic)x).Equals((dynamic)y);
        if (x is IComparable compx && y is IComparable compy)
          return compx.CompareTo(compy) == 0;

        if (x is ValueType vtypex && y is ValueType vtypey)
          return vtypex.Equals(vtypey);
      }

      return false;
    }
    /// <summary>
    /// Gets the hash code for the specified object.
    /// </summary>
    /// <param name="goo">Object to evaluate.</param>
    /// <returns>The valid <see cref="object.GetHashCode"/> for the provided object.</returns>
    public int GetHashCode(IGH_Goo goo)
    {
      if (goo == null)
        return 0;

      if (IsEquatable(goo.GetType()))
        return goo.GetHashCode();

      if (goo is IGH_GeometricGoo geo && geo.IsReferencedGeometry)
        return geo.ReferenceID.GetHashCode();

      if (goo is IGH_QuickCast quick)
        return quick.QC_Hash();

      if (goo is GH_StructurePath structure)
        return structure.Value.GetHashCode();

      if (goo is GH_Culture culture)
        return culture.Value.LCID;

      // Any source numeric value, including 'string'.
      if (goo is IComparable sourceComparable)
        return sourceComparable.GetHashCode();

      var variable = goo.ScriptVariable();
      if (variable != null)
      {
        if (IsEquatable(variable.GetType()))
          return variable.GetHashCode();

        // Then finally check for comparable numeric values.
        var comparable = variable as IComparable;
        if (comparable != null)
          return comparable.GetHashCode();

        var valueType = variable as ValueType;
        if (valueType != null)
          return valueType.GetHashCode();
      }

      return 0;
    }
  }
}
