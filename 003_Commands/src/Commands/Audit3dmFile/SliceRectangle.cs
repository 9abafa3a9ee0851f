using Eto.Drawing;

namespace Commands.Commands.Audit3dmFile
{
    /// <summary>
    /// The area a slice takes in the treemap, in pixels, with what the drawing needs of the one
    /// element it shows.
    /// </summary>
    public class SliceRectangle<T>
    {
        public Slice<T> Slice { get; set; }
        public int X { get; set; }
        public int Y { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }
        public System.Guid Id { get; set; }
        public Color Color { get; set; }
        public int Depth { get; set; }
        public bool IsSyntheticLayer { get; set; }
        public bool IsValid { get; set; } = true;
        public bool IsHidden { get; set; }
        public bool IsLocked { get; set; }
        /// <summary>
        /// The smaller side used to choose the fill and borders, shared by siblings of similar size.
        /// </summary>
        public int EffectiveMinSide { get; set; }
    }
}
