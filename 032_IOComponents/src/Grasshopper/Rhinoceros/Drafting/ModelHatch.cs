using Grasshopper.Kernel.Types;

namespace Grasshopper.Rhinoceros.Drafting
{
    /// <summary>
    /// Represents a filled, recognizable two-dimensional region.
    /// </summary>
    internal class ModelHatch
    {
        /// <summary>
        /// The wrapped hatch goo; every property below reads straight from it, so it must not be
        /// null.
        /// </summary>
        readonly GH_Hatch Value;

        /// <summary>
        /// Initializes a new instance of the <see cref="ModelHatch"/> class.
        /// </summary>
        public ModelHatch(GH_Hatch value)
        {
            Value = value;
        }

        /// <summary>
        /// Gets the pattern of the hatch.
        /// </summary>
        public ModelHatchPattern Pattern
        {
            // Read on each access, so it reflects the current state of the wrapped goo.
            get { return Value.Pattern; }
        }

        /// <summary>
        /// Gets the rotation of the hatch pattern.
        /// </summary>
        public double Rotation
        {
            // Taken from the inner hatch geometry, not from the goo wrapper.
            get { return Value.Value.PatternRotation; }
        }

        /// <summary>
        /// Gets the scale of the hatch pattern.
        /// </summary>
        public double Scale
        {
            get { return Value.Value.PatternScale; }
        }

        /// <summary>
        /// Gets a value indicating whether to render the hatch
        /// boundary.
        /// </summary>
        public bool ShowBoundary
        {
            // Read from the goo rather than the geometry, like the background color.
            get { return Value.BoundaryVisible; }
        }

        /// <summary>
        /// Gets the background color of the hatch.
        /// </summary>
        public ModelColor Background
        {
            get { return (ModelColor)Value.BackgroundColor; }
        }
    }
}
