using Grasshopper.Kernel.Types;

namespace Grasshopper.Rhinoceros.Annotations
{
    /// <summary>
    /// Represents an annotation object.
    /// </summary>
    internal class ModelAnnotation
    {
        /// <summary>
        /// The wrapped annotation goo; the style is read from it on each access.
        /// </summary>
        readonly GH_AnnotationBase Value;

        /// <summary>
        /// Initializes a new instance of the <see cref="ModelAnnotation"/> class.
        /// </summary>
        public ModelAnnotation(GH_AnnotationBase value)
        {
            Value = value;
        }

        /// <summary>
        /// Gets the annotation style used to transform annotation geometry.
        /// </summary>
        public ModelAnnotationStyle Style
        {
            // Read on each access from the wrapped goo, which must not be null.
            get { return Value.Style; }
        }
    }
}
