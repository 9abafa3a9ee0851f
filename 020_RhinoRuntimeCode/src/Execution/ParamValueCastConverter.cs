/*
 * Serves as the base for converters that accept a value only when it is already an instance of the
 * target type, passing that same object through unchanged.
 */
using System;

namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// Represents the basis for converters that use C# cast exclusively.
    /// </summary>
    public abstract class ParamValueCastConverter : ParamValueConverter
    {
        public ParamValueCastConverter(ParamConverterIdentity id, ParamType paramType)
            : base(id, paramType)
        {}

        /// <summary>
        /// Direction is ignored. Null data, or data whose runtime type TargetType.Type cannot
        /// accept, returns false with target null.
        /// </summary>
        public override bool Cast(ConvertDirection direction, object data, out object target)
        {
            target = null;

            if (data == null) { return false; }

            if (TargetType.Type.IsAssignableFrom(data.GetType()))
            {
                target = data;
                return true;
            }

            return false;
        }
    }
}
