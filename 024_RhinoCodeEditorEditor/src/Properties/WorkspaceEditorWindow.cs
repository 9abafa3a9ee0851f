using Eto.Drawing;
using Eto.Forms;
using System.Linq;
using Rhino.Runtime.Code.Serialization;

namespace RhinoCodeEditor.Editor.Properties
{
    /// <summary>
    /// Represents the model for tracked window position information on the code editor.
    /// </summary>
    class WorkspaceEditorWindow : ISerializable
    {
        /// <summary>
        /// Gets a static representation of an empty <see cref="WorkspaceEditorWindow"/>.
        /// </summary>
        public static WorkspaceEditorWindow Empty { get; } = new WorkspaceEditorWindow();

        /// <summary>
        /// Gets the location of the code editor.
        /// </summary>
        public Point Location { get; private set; } = Point.Empty;

        /// <summary>
        /// Gets the size of the code editor.
        /// </summary>
        public Size Size { get; private set; } = Size.Empty;

        /// <summary>
        /// Initialised a new instance of the <see cref="WorkspaceEditorWindow"/> class.
        /// </summary>
        [DataConstructor]
        public WorkspaceEditorWindow() { }

        /// <summary>
        /// Initialised a new instance of the <see cref="WorkspaceEditorWindow"/> class.
        /// </summary>
        /// <param name="location">The location of the code editor.</param>
        /// <param name="size">The size of the code editor.</param>
        public WorkspaceEditorWindow(Point location, Size size)
        {
            // A zero size means no saved bounds, so the location is dropped too; Empty then stays
            // equal to any zero-sized window.
            Location = size.IsZero ? Point.Empty : location;
            Size = size;
        }

        /// <summary>
        /// Initialised a new instance of the <see cref="WorkspaceEditorWindow"/> class.
        /// </summary>
        /// <param name="form">A reference to a Eto.Forms <see cref="Form"/> instance.</param>
        public WorkspaceEditorWindow(Form form)
        {
            // The owner's screen is preferred so the offset is measured against the screen of the
            // main window rather than the editor's own.
            var screen = form.Owner?.Screen ?? form.Screen;

            // Location is stored relative to the working area's top left, so it survives screen
            // origins that differ between sessions. For example a form at (2020, 100) on a screen
            // starting at (1920, 0) is stored as (100, 100).
            Location = form.ClientSize.IsZero ? Point.Empty : form.Location - (Eto.Drawing.Point)screen.WorkingArea.TopLeft;
            // ClientSize is stored, not the outer size, so restoring applies it to the client
            // area.
            Size = form.ClientSize;
        }

        /// <summary>
        /// Returns a bounded window by checking whether the editor fits a monitor screens. We need
        /// to delegate this back to the UI layer becue it cannot be resolved here.
        /// </summary>
        /// <returns>
        /// A <see cref="WorkspaceEditorWindow"/> instance that matches the current window bounds.
        /// </returns>
        public WorkspaceEditorWindow GetBoundedWindow(Form form)
        {
            // Must match the screen choice in the Form constructor, since the stored location is
            // relative to that screen's working area.
            var screen = form.Owner?.Screen ?? form.Screen;

            // We need to check whether the Rhino floating window is on a screen, because this means
            // it is floating within the desktop coordinates, and we need to assign it a temporary
            // screen to perform boundary checks, which applies to both dual screen and monitor setups.
            if (AdjustForDesktop(Location, screen, out var point, out var target))
            {
                // Check whether the code editor fits within the screen, otherwise we adjust its width
                // and height to fit within the screen bounds.
                AdjustForScreen(point, Size, target, out var size);
                // The returned window holds the absolute desktop point, not the relative offset
                // used in storage.
                return new WorkspaceEditorWindow(point, size);
            }

            // When no screen contains the point, Empty signals the caller to fall back to default
            // placement.
            return Empty;
        }

        /// <summary>
        /// Adjusts the given Eto Location to fit on any of the available monitors.
        /// </summary>
        /// <param name="location">The location of the code editor.</param>
        /// <param name="screen">The current screen of the code editor.</param>
        /// <param name="adjustedPoint">The adjusted location of the code editor.</param>
        /// <param name="adjustedScreen">The adjusted screen of the code editor.</param>
        /// <returns><c>true</c> if the location is adjusted; otherwise, <c>false</c>.</returns>
        bool AdjustForDesktop(Point location, Screen screen, out Point adjustedPoint, out Screen adjustedScreen)
        {
            // Out values are reset first so a false result never carries a partial screen or
            // point.
            adjustedScreen = null;
            adjustedPoint = default;

            // Converts the stored relative offset back to desktop coordinates before searching all
            // screens.
            var pt = (Eto.Drawing.Point)screen.WorkingArea.TopLeft + location;
            // Only the top-left corner is tested, so a window whose corner is on a screen is kept
            // even if most of it is off that screen.
            var containingScreen = Screen.Screens.FirstOrDefault(s => s.WorkingArea.Contains(pt));

            if (containingScreen is not null)
            {
                adjustedScreen = containingScreen;
                adjustedPoint = pt;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Adjusts the given Eto Size to fit on any of the available monitors or the current monitor.
        /// </summary>
        /// <param name="location">An adjusted location point, or default.</param>
        /// <param name="size">The size of the code editor.</param>
        /// <param name="screen">The current or recalculated screen.</param>
        /// <param name="adjustedSize">The recalculated size.</param>
        void AdjustForScreen(Point location, Size size, Screen screen, out Size adjustedSize)
        {
            // The rectangle uses the absolute point found by AdjustForDesktop, in the target
            // screen's coordinates.
            var rect = new Rectangle(location.X, location.Y, size.Width, size.Height);
            if (screen.WorkingArea.Contains(rect))
            {
                adjustedSize = size;
                return;
            }

            // Only the right and bottom overflow are trimmed; the point already lies inside the
            // screen. For example width 1200 at x 1000 on a screen ending at 1920 becomes 920.
            adjustedSize = new Size
            {
                Width = rect.Right > screen.WorkingArea.Right ? size.Width - (int)(rect.Right - screen.WorkingArea.Right) : size.Width,
                Height = rect.Bottom > screen.WorkingArea.Bottom ? size.Height - (int)(rect.Bottom - screen.WorkingArea.Bottom) : size.Height
            };
        }

        /// <summary>
        /// Determines whether the specified object is not equal to the current object.
        /// </summary>
        /// <param name="left">A workspace window properties.</param>
        /// <param name="right">Another workspace window properties.</param>
        /// <returns>
        /// <c>true</c> if the specified object is a different to the current object; otherwise, <c>false</c>.
        /// </returns>
        public static bool operator !=(WorkspaceEditorWindow left, WorkspaceEditorWindow right) => !(left == right);

        /// <summary>
        /// Determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="left">A workspace window properties.</param>
        /// <param name="right">Another workspace window properties.</param>
        /// <returns>
        /// <c>true</c> if the specified object is a equal to the current object; otherwise, <c>false</c>.
        /// </returns>
        public static bool operator ==(WorkspaceEditorWindow left, WorkspaceEditorWindow right)
        {
            // Two nulls compare equal; a null left with a non-null right does not.
            if (left is null)
                return right is null;

            return left.Equals(right);
        }

        /// <summary>
        /// Determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="other">Another object to compare with the current object.</param>
        /// <returns>
        /// <c>true</c> if the specified object is a equal to the current object; otherwise, <c>false</c>.
        /// </returns>
        public bool Equals(WorkspaceEditorWindow other)
        {
            // Equality compares the location and size values directly.
            return other is not null && Location == other.Location && Size == other.Size;
        }

        /// <summary>
        /// Determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="obj">
        /// An object to compare with the current object.
        /// </param>
        /// <returns>
        /// <c>true</c> if the specified object is a equal to the current object; otherwise, <c>false</c>.
        /// </returns>
        public override bool Equals(object obj) => Equals(obj as WorkspaceEditorWindow);

        /// <summary>
        /// Returns a hash code for this instance.
        /// </summary>
        /// <returns>
        /// A hash code for the the current object.
        /// </returns>
        public override int GetHashCode()
        {
            // The multiply-and-add may overflow; unchecked lets it wrap instead of throwing.
            unchecked
            {
                var hash = 17;
                hash = hash * 23 + Location.GetHashCode();
                hash = hash * 23 + Size.GetHashCode();
                return hash;
            }
        }

        /// <summary>
        /// Deserialises from an input stream.
        /// </summary>
        /// <param name="reader">A source reader.</param>
        public void Read(IReader reader)
        {
            // Missing keys leave the out values at zero, so an absent location or size reads back
            // as Point.Empty or Size.Empty, matching what Write omits.
            reader.TryReadInt32("x", out var x);
            reader.TryReadInt32("y", out var y);
            Location = new Eto.Drawing.Point(x, y);

            reader.TryReadInt32("width", out var width);
            reader.TryReadInt32("height", out var height);
            Size = new Eto.Drawing.Size(width, height);
        }

        /// <summary>
        /// Serialises to an output stream.
        /// </summary>
        /// <param name="writer">A target writer.</param>
        public void Write(IWriter writer)
        {
            // Empty location and size are skipped here and restored as zero by Read.
            if (Location != Point.Empty)
            {
                writer.WriteInt32("x", Location.X);
                writer.WriteInt32("y", Location.Y);
            }

            if (Size != Size.Empty)
            {
                writer.WriteInt32("width", Size.Width);
                writer.WriteInt32("height", Size.Height);
            }
        }
    }
}
