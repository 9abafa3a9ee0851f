using Grasshopper.Kernel.Types;

namespace Grasshopper.Rhinoceros.Model
{
    /// <summary>
    /// Represents an instance of an instance definition.
    /// </summary>
    internal class ModelInstanceReference
    {
        /// <summary>
        /// The wrapped goo; the definition is read from it on each access.
        /// </summary>
        readonly GH_InstanceReference Value;

        /// <summary>
        /// Initializes a new instance of the <see cref="ModelInstanceReference"/> class.
        /// </summary>
        public ModelInstanceReference(GH_InstanceReference value)
        {
            Value = value;
        }

        /// <summary>
        /// Gets the instance definition of the instance reference.
        /// </summary>
        public ModelInstanceDefinition Definition
        {
            // Read on each access from the wrapped goo, which must not be null.
            get { return Value.InstanceDefinition; }
        }
    }
}
