using System;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;

namespace Grasshopper.Rhinoceros.Model
{
    /// <summary>
    /// Represents a geometric object.
    /// </summary>
    internal class ModelGeometry
    {
        /// <summary>
        /// May be null; IsValid and Equals handle that, but GetHashCode does not.
        /// </summary>
        readonly IGH_GeometricGoo Value;

        /// <summary>
        /// Initializes a new instance of the <see cref="ModelGeometry"/> class.
        /// </summary>
        public ModelGeometry(IGH_GeometricGoo value)
        {
            Value = value;
        }

        /// <summary>
        /// Gets a value indicating whether the geometry is valid.
        /// </summary>
        public bool IsValid
        {
            // A null value counts as invalid instead of throwing.
            get { return Value?.IsValid ?? false; }
        }

        /// <summary>
        /// Serves as the default hash function.
        /// </summary>
        public override int GetHashCode()
        {
            // Hashes by the runtime type only, so values that compare equal always share a hash,
            // and many unequal values share one too.
            return Value.GetType().GetHashCode();
        }

        /// <summary>
        /// Determines whether the specified object is equal to the current object.
        /// </summary>
        public override bool Equals(object obj)
        {
            // Compares the script form of the goo, so a LineCurve matches a Line and an ArcCurve
            // matches an Arc or Circle.
            var value = Value?.ScriptVariable();
            switch (value)
            {
                case Point3d point:
                    return point.Equals(obj);
                case LineCurve lineCurve:
                    switch (obj)
                    {
                        case Line line:
                            return lineCurve.Line.Equals(line);
                    }
                    return false;
                case ArcCurve arcCurve:
                    switch (obj)
                    {
                        case Arc arc:
                            if (arcCurve.Arc.Equals(arc)) return true;
                            break;
                        case Circle circle:
                            // A circle only matches a closed arc with the same center and radius;
                            // arc start angles are not compared.
                            if (arcCurve.Arc.IsCircle)
                            {
                                if (arcCurve.Arc.Center.Equals(circle.Center))
                                {
                                    return arcCurve.Arc.Radius.Equals(circle.Radius);
                                }
                            }
                            break;
                    }
                    return false;
                case GeometryBase geometryBase:
                    // Any other geometry goes through the shared equality helper; an obj that is
                    // not GeometryBase is passed as null.
                    return ModelObject.ModelContentEnabler.GeometryEquals(geometryBase, obj as GeometryBase);
            }
            return false;
        }
    }
}
