/*
 * Builds a scrollable legend that pairs each treemap color with an icon and a label. The entries
 * fall into three sections, followed by a fixed table of hatched status swatches. Colors come from
 * TreeMapView's lookups by object or component type, and the hatch bitmaps come from TreeMapView's
 * pattern factories, so neither is defined here. Each entry section sits inside its own Panel
 * recorded in m_sections. On every resize, RelayoutColumns computes a column count from the width
 * and, only when that count changes, swaps a freshly built grid into each Panel. The owner must
 * call DisposeResources to release the brushes, the hatch bitmaps and any cached gradient bitmaps.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino.DocObjects;
using Rhino.UI;
using System;
using System.Collections.Generic;
namespace Commands.Commands.Audit3dmFile
{
    /// <summary>
    /// A scrollable color legend for the audit treemap visualization.
    /// The entry grids re-flow into as many columns as the control's width allows.
    /// </summary>
    public class LegendControl : Scrollable
    {
        /// <summary>
        /// Pairs the Panel whose Content is replaced on relayout with the entry list needed to
        /// rebuild its grid, so RelayoutColumns can regenerate every section without rebuilding the
        /// whole legend.
        /// </summary>
        private class SectionHost
        {
            public Panel Host { get; }
            public IList<LegendEntry> Entries { get; }
            public SectionHost(Panel host, IList<LegendEntry> entries)
            {
                Host = host;
                Entries = entries;
            }
        }

        /// <summary>
        /// Immutable description of one legend row: its text, its swatch color and an optional
        /// icon, which may be null and then renders as an empty placeholder of the same size.
        /// </summary>
        private class LegendEntry
        {
            public string Label { get; }
            public Color Color { get; }
            public Icon Icon { get; }

            public LegendEntry(string label, Color color, Icon icon)
            {
                Label = label;
                Color = color;
                Icon = icon;
            }
        }

        // -----------------------------------------------------------------
        // Fields
        // -----------------------------------------------------------------

        // Color swatch dimensions
        private static readonly Size SwatchSize = new Size(28, 18);
        // Icon dimensions may widen the legend's minimum desired width.
        private static readonly Size LegendIconSize = new Size(24, 24);
        /// <summary>
        /// The status swatch is slightly taller than the color swatch, and it is drawn over a gray
        /// background so the hatch pattern has something to sit on.
        /// </summary>
        private static readonly Size StatusSwatchSize = new Size(28, 22);
        private static readonly Color SwatchBorderColor = OpenColor.Gray6;
        private static readonly Color StatusSampleBackground = OpenColor.Gray2;
        // Column layout: adaptive column count plus tighter internal padding.
        private const int MaxColumns = 8;
        private const int DefaultColumns = 2;
        private const int ColumnSpacing = 16;
        private const int EntryMinWidth = 210;
        /// <summary>
        /// Subtracted from the control width before columns are fitted, so the usable width is
        /// always smaller than the control itself.
        /// </summary>
        private const int WidthInset = 52;
        private Eto.Forms.StackLayout m_root;
        /// <summary>
        /// Starts at DefaultColumns, so the first build lays every section out in 2 columns until a
        /// resize computes a different count.
        /// </summary>
        private int m_currentColumns = DefaultColumns;
        private readonly List<SectionHost> m_sections = new List<SectionHost>();
        /// <summary>
        /// Holds one bitmap per color requested through GetGradientBitmap; the cache owns these
        /// bitmaps and DisposeResources releases them.
        /// </summary>
        private readonly Dictionary<Color, Bitmap> m_gradientCache = new Dictionary<Color, Bitmap>();
        private readonly Bitmap m_invalidHatch;
        private readonly Bitmap m_hiddenHatch;
        private readonly Bitmap m_lockedHatch;
        /// <summary>
        /// Each brush wraps the matching hatch bitmap, so the bitmaps must outlive the brushes;
        /// both are disposed together in DisposeResources.
        /// </summary>
        private readonly TextureBrush m_invalidBrush;
        private readonly TextureBrush m_hiddenBrush;
        private readonly TextureBrush m_lockedBrush;
        private const int SectionGap = 14;  // vertical padding between sections

        // -----------------------------------------------------------------
        // Constructor
        // -----------------------------------------------------------------

        public LegendControl()
        {
            // The hatch bitmaps and brushes must exist before BuildContent runs, because
            // BuildStatusTable captures the brushes in its swatch paint handlers.
            m_invalidHatch = TreeMapView.CreateInvalidHatchPattern();
            m_hiddenHatch = TreeMapView.CreateHiddenHatchPattern();
            m_lockedHatch = TreeMapView.CreateLockedHatchPattern();
            m_invalidBrush = new TextureBrush(m_invalidHatch);
            m_hiddenBrush = new TextureBrush(m_hiddenHatch);
            m_lockedBrush = new TextureBrush(m_lockedHatch);

            Border = BorderType.None;
            ExpandContentWidth = true;
            ExpandContentHeight = false;
            // BuildContent assigns m_root and fills m_sections, which RelayoutColumns later
            // depends on.
            Content = BuildContent();

            // Subscribed after Content is built, so the first size change always finds m_sections
            // populated.
            SizeChanged += (s, e) => RelayoutColumns();
        }

        /// <summary>
        /// Disposes the pattern/gradient bitmaps and texture brushes this
        /// control creates. Call from the owner's OnClosed.
        /// </summary>
        public void DisposeResources()
        {
            // Brushes are released before the bitmaps they wrap, and the cache is cleared so a
            // second call disposes nothing twice.
            m_invalidBrush?.Dispose();
            m_hiddenBrush?.Dispose();
            m_lockedBrush?.Dispose();
            m_invalidHatch?.Dispose();
            m_hiddenHatch?.Dispose();
            m_lockedHatch?.Dispose();
            foreach (var bitmap in m_gradientCache.Values)
                bitmap?.Dispose();
            m_gradientCache.Clear();
        }

        // -----------------------------------------------------------------
        // UI construction
        // -----------------------------------------------------------------

        private Control BuildContent()
        {
            // Stored in a field because AddEntrySection appends to m_root.Items while the sections
            // are being built.
            m_root = new Eto.Forms.StackLayout
            {
                Orientation = Orientation.Vertical,
                Padding = new Padding(ColumnSpacing, 8),
                Spacing = 0,
                HorizontalContentAlignment = HorizontalAlignment.Stretch
            };

            // Only the three entry sections go through AddEntrySection and are registered for
            // reflow; the status table is added directly, so its layout never changes with width.
            AddEntrySection(ObjectEntries());
            m_root.Items.Add(Spacer(SectionGap));
            AddEntrySection(DocumentEntries());
            m_root.Items.Add(Spacer(SectionGap));
            AddEntrySection(OtherEntries());
            m_root.Items.Add(Spacer(SectionGap));
            m_root.Items.Add(BuildStatusTable());

            return m_root;
        }

        private void AddEntrySection(IList<LegendEntry> entries)
        {
            // The grid is wrapped in a Panel so relayout can replace Panel.Content and leave the
            // section's position in m_root untouched.
            var entryTable = new Panel { Content = BuildEntryGrid(entries, m_currentColumns) };
            m_sections.Add(new SectionHost(entryTable, entries));
            m_root.Items.Add(entryTable);
        }

        /// <summary>Rebuilds the column count of the entry grids whenever the control
        /// is resized. Sizes the number of columns to the available width so entries
        /// pack tightly across many columns.</summary>
        private void RelayoutColumns()
        {
            // Rebuilding is skipped when the count is unchanged, so ordinary resizes that stay
            // within one column band create no new controls.
            int columns = ComputeColumns(Width);
            if (columns == m_currentColumns)
                return;
            m_currentColumns = columns;

            // Every registered section is rebuilt with the same count, which keeps all the entry
            // grids aligned to one column layout.
            foreach (var section in m_sections)
                section.Host.Content = BuildEntryGrid(section.Entries, columns);
        }

        /// <summary>Number of entry columns for a control width. Adaptive so
        /// each column is only as wide as needed: columns are EntryMinWidth plus
        /// the gap between columns, capped at MaxColumns.</summary>
        private static int ComputeColumns(int controlWidth)
        {
            // Widths too small to hold a single entry after the inset fall back to one column; for
            // example, any width below 52 + 210 = 262 returns 1.
            int available = controlWidth - WidthInset;
            if (available < EntryMinWidth)
                return 1;
            int columnSpan = EntryMinWidth + ColumnSpacing;
            // n columns need n entry widths but only n − 1 gaps, so n·210 + (n − 1)·16 ≤ available
            // becomes n·226 ≤ available + 16. For a width of 1000: available is 948, (948 + 16) /
            // 226 = 4 columns; a width of 700 gives 664 / 226 = 2.
            int fitted = (available + ColumnSpacing) / columnSpan;
            return Math.Max(1, Math.Min(MaxColumns, fitted));
        }

        private static Control Spacer(int height) => new Panel { Height = height };

        /// <summary>
        /// Lays out entries in a TableLayout with <paramref name="columns"/> columns.
        /// Each cell holds a row with a color swatch, an icon and a label.
        /// </summary>
        private Control BuildEntryGrid(IList<LegendEntry> entries, int columns)
        {
            // Clamped so a zero or negative count cannot stall the row loop, which advances i by
            // columns.
            if (columns < 1)
                columns = 1;
            var grid = new TableLayout { Spacing = new Size(ColumnSpacing, 4) };

            // Entries are filled row by row, left to right. For example, 16 entries with 3 columns
            // give 6 rows, and the last row holds one entry.
            for (int i = 0; i < entries.Count; i += columns)
            {
                var row = new TableRow();
                for (int col = 0; col < columns; col++)
                {
                    int idx = i + col;
                    // Slots past the last entry get an empty Panel, so every row has the same
                    // number of cells and the columns stay aligned.
                    Control cell = idx < entries.Count
                        ? EntryControl(entries[idx])
                        : new Panel();

                    // Every cell scales, so extra width is shared across all the columns rather
                    // than given to one of them.
                    row.Cells.Add(new TableCell(cell, scaleWidth: true));
                }
                grid.Rows.Add(row);
            }

            return grid;
        }

        private Control EntryControl(LegendEntry entry)
        {
            // The swatch and the icon keep fixed sizes, so labels start at the same offset in
            // every entry, even when the icon is null.
            var layout = new StackLayout
            {
                Orientation = Orientation.Horizontal,
                Spacing = 8,
                VerticalContentAlignment = VerticalAlignment.Center,
                Items =
                {
                    new StackLayoutItem(MakeColorSwatch(entry.Color)),
                    new StackLayoutItem(MakeIconView(entry.Icon))
                }
            };

            // The label expands to take the remaining width and wraps by word, so long localized
            // text grows the row in height instead of widening the column.
            layout.Items.Add(new StackLayoutItem(new Label
            {
                Text = entry.Label,
                VerticalAlignment = VerticalAlignment.Center,
                Wrap = WrapMode.Word
            }, expand: true));

            return layout;
        }

        private Control BuildStatusTable()
        {
            var table = new TableLayout { Spacing = new Size(12, 6) };
            // The header row fixes four columns. Only Meaning scales, so it absorbs extra width
            // while Style, Icon and State stay at their natural size.
            table.Rows.Add(new TableRow(
                new TableCell(HeaderLabel(Localization.LocalizeString("Style", 3937)), scaleWidth: false),
                new TableCell(HeaderLabel(Localization.LocalizeString("Icon", 3938)), scaleWidth: false),
                new TableCell(HeaderLabel(Localization.LocalizeString("State", 3939)), scaleWidth: false),
                new TableCell(HeaderLabel(Localization.LocalizeString("Meaning", 3940)), scaleWidth: true)
            ));
            table.Rows.Add(StatusRow(m_invalidBrush, Audit3dmFileIcons.WarningIcon,
                Localization.LocalizeString("Invalid", 3941), Localization.LocalizeString("The object failed validation and may not display or behave correctly.", 3942)));
            table.Rows.Add(StatusRow(m_hiddenBrush, Audit3dmFileIcons.HiddenIcon,
                Localization.LocalizeString("Hidden", 3943), Localization.LocalizeString("The object is hidden in the model.", 3944)));
            table.Rows.Add(StatusRow(m_lockedBrush, Audit3dmFileIcons.LockedIcon,
                Localization.LocalizeString("Locked", 3945), Localization.LocalizeString("The object is locked and cannot be selected or edited.", 3946)));
            return table;
        }

        /// <summary>
        /// Builds one status row as swatch, icon, name and meaning, in the same order as the header
        /// columns.
        /// </summary>
        private TableRow StatusRow(TextureBrush brush, Icon badge, string name, string meaning)
        {
            return new TableRow(
                new TableCell(MakeStatusSwatch(brush), false),
                new TableCell(MakeIconView(badge), false),
                new TableCell(new Label { Text = name, VerticalAlignment = VerticalAlignment.Center }, false),
                new TableCell(new Label { Text = meaning, Wrap = WrapMode.Word, VerticalAlignment = VerticalAlignment.Center }, true)
            );
        }

        private static Label HeaderLabel(string text) => new Label
        {
            Text = text,
            Font = SystemFonts.Bold()
        };

        /// <summary>
        /// Returns a small colored swatch drawn with a Drawable.
        /// </summary>
        private Control MakeColorSwatch(Color color)
        {
            var swatch = new Drawable { Size = SwatchSize };
            // The color is captured by the handler, so each swatch repaints with the color it was
            // created with.
            swatch.Paint += (s, e) =>
            {
                // Insetting by half a pixel and shrinking by one keeps the one-pixel border stroke
                // on pixel centers inside the drawable, so no edge is clipped.
                var rect = new RectangleF(0.5f, 0.5f, SwatchSize.Width - 1, SwatchSize.Height - 1);
                e.Graphics.FillRectangle(new SolidBrush(color), rect);
                e.Graphics.DrawRectangle(new Pen(SwatchBorderColor), rect);
            };
            return swatch;
        }

        /// <summary>Returns a cached (per-color) bitmap of TreeMapView's gradient swatch
        /// for the dynamic color-by-type entries.</summary>
        private Bitmap GetGradientBitmap(Color color)
        {
            // The first request for a color creates the bitmap through TreeMapView and stores it,
            // and later requests return that same instance.
            if (!m_gradientCache.TryGetValue(color, out var bitmap))
            {
                bitmap = TreeMapView.GetGradientBitMapWithColor(color);
                m_gradientCache[color] = bitmap;
            }
            return bitmap;
        }

        /// <summary>Returns a hatched swatch for a fixed status state.</summary>
        private static Control MakeStatusSwatch(TextureBrush brush)
        {
            var swatch = new Drawable { Size = StatusSwatchSize };
            swatch.Paint += (s, e) =>
            {
                var rect = new RectangleF(0.5f, 0.5f, StatusSwatchSize.Width - 1, StatusSwatchSize.Height - 1);
                // Paint order matters: the gray background goes first, then the hatch brush over
                // it, and the border last so the hatch never covers it.
                e.Graphics.FillRectangle(new SolidBrush(StatusSampleBackground), rect);
                e.Graphics.FillRectangle(brush, rect.X, rect.Y, rect.Width, rect.Height);
                e.Graphics.DrawRectangle(new Pen(SwatchBorderColor), rect);
            };
            return swatch;
        }

        /// <summary>Returns an ImageView showing the icon at legend size, or an
        /// empty placeholder when there is no icon.</summary>
        private static Control MakeIconView(Icon icon)
        {
            // The ImageView keeps LegendIconSize even when the icon is null, so rows without an
            // icon stay aligned with the others.
            return new ImageView
            {
                Image = icon?.WithSize(LegendIconSize),
                Size = LegendIconSize
            };
        }

        // -----------------------------------------------------------------
        // Data helpers – pull colors and icons from TreeMapView's color tables
        // -----------------------------------------------------------------

        private static LegendEntry Obj(string label, ObjectType type, Icon icon) =>
            new LegendEntry(label, TreeMapView.GetColorForObjectType(type), icon);

        /// <summary>
        /// Like Obj, but the color is looked up by document component type instead of object type.
        /// </summary>
        private static LegendEntry Comp(string label, ModelComponentType type, Icon icon) =>
            new LegendEntry(label, TreeMapView.GetColorForModelComponentType(type), icon);

        /// <summary>
        /// Entry order here is the display order, filled row by row across the columns.
        /// </summary>
        private static IList<LegendEntry> ObjectEntries() => new List<LegendEntry>
        {
            Obj(Localization.LocalizeString("Points", 3947),         ObjectType.Point,           Audit3dmFileIcons.PointIcon),
            Obj(Localization.LocalizeString("Point Clouds", 3948),    ObjectType.PointSet,        Audit3dmFileIcons.PointCloudIcon),
            Obj(Localization.LocalizeString("Curves", 3949),          ObjectType.Curve,           Audit3dmFileIcons.CurveIcon),
            Obj(Localization.LocalizeString("Surfaces", 3950),        ObjectType.Surface,         Audit3dmFileIcons.SurfaceIcon),
            Obj(Localization.LocalizeString("BReps", 3951),           ObjectType.Brep,            Audit3dmFileIcons.BRepIcon),
            Obj(Localization.LocalizeString("Extrusions", 3952),      ObjectType.Extrusion,       Audit3dmFileIcons.ExtrusionIcon),
            Obj(Localization.LocalizeString("SubDs", 3953),           ObjectType.SubD,            Audit3dmFileIcons.SubDIcon),
            Obj(Localization.LocalizeString("Meshes", 3954),          ObjectType.Mesh,            Audit3dmFileIcons.MeshIcon),
            Obj(Localization.LocalizeString("Hatches", 3955),         ObjectType.Hatch,           Audit3dmFileIcons.HatchPatternIcon),
            Obj(Localization.LocalizeString("Annotations", 3956),     ObjectType.Annotation,      Audit3dmFileIcons.AnnotationIcon),
            Obj(Localization.LocalizeString("Text Dots", 3957),       ObjectType.TextDot,         Audit3dmFileIcons.TextDotIcon),
            Obj(Localization.LocalizeString("Lights", 3958),          ObjectType.Light,           Audit3dmFileIcons.LightIcon),
            Obj(Localization.LocalizeString("Block Instances", 3959), ObjectType.InstanceReference, Audit3dmFileIcons.InstanceDefinitionTableIcon),
            Obj(Localization.LocalizeString("Clipping Planes", 3960), ObjectType.ClipPlane,       Audit3dmFileIcons.ClipPlaneIcon),
            Obj(Localization.LocalizeString("Cages", 3961),           ObjectType.Cage,            Audit3dmFileIcons.CageIcon),
            Obj(Localization.LocalizeString("Details", 3962),         ObjectType.Detail,          Audit3dmFileIcons.DetailIcon),
        };

        private static IList<LegendEntry> DocumentEntries() => new List<LegendEntry>
        {
            Comp(Localization.LocalizeString("Layers", 3963),               ModelComponentType.Layer,            Audit3dmFileIcons.LayersIcon),
            Comp(Localization.LocalizeString("Materials", 3964),            ModelComponentType.RenderMaterial,    Audit3dmFileIcons.MaterialIcon),
            Comp(Localization.LocalizeString("Groups", 3965),               ModelComponentType.Group,             Audit3dmFileIcons.GroupIcon),
            Comp(Localization.LocalizeString("Block Definitions", 3966),    ModelComponentType.InstanceDefinition, Audit3dmFileIcons.InstanceDefinitionTableIcon),
            Comp(Localization.LocalizeString("Line Patterns", 3967),        ModelComponentType.LinePattern,       Audit3dmFileIcons.LineTypeIcon),
            Comp(Localization.LocalizeString("Hatch Patterns", 3968),       ModelComponentType.HatchPattern,      Audit3dmFileIcons.HatchPatternIcon),
            Comp(Localization.LocalizeString("Dimension Styles", 3969),     ModelComponentType.DimStyle,          Audit3dmFileIcons.DimensionIcon),
            Comp(Localization.LocalizeString("Text Styles", 3970),          ModelComponentType.TextStyle,         Audit3dmFileIcons.TextIcon),
            Comp(Localization.LocalizeString("Section Styles", 3971),       ModelComponentType.SectionStyle,      Audit3dmFileIcons.SectionStyleIcon),
            Comp(Localization.LocalizeString("History Records", 3972),      ModelComponentType.HistoryRecord,     Audit3dmFileIcons.HistoryTableIcon),
            Comp(Localization.LocalizeString("Markups", 3973),              ModelComponentType.Markup,            Audit3dmFileIcons.MarkupIcon),
            Comp(Localization.LocalizeString("Texture Mappings", 3974),     ModelComponentType.TextureMapping,    Audit3dmFileIcons.TextureIcon),
            Comp(Localization.LocalizeString("Embedded Files", 3975),       ModelComponentType.EmbeddedFile,      Audit3dmFileIcons.BitmapIcon),
        };

        /// <summary>
        /// Render Materials uses the same component type as Materials, so the two share a color.
        /// Render Environments, User Data and Smaller Items use fixed colors instead of a type
        /// lookup.
        /// </summary>
        private static IList<LegendEntry> OtherEntries() => new List<LegendEntry>
        {
            Comp(Localization.LocalizeString("Render Materials", 3976), ModelComponentType.RenderMaterial,    Audit3dmFileIcons.MaterialIcon),
            new LegendEntry(Localization.LocalizeString("Render Environments", 3977), OpenColor.Orange7,      Audit3dmFileIcons.EnvironmentIcon),
            Comp(Localization.LocalizeString("Render Textures", 3978),  ModelComponentType.RenderContent,     Audit3dmFileIcons.TextureIcon),
            new LegendEntry(Localization.LocalizeString("User Data", 3979),         TreeMapView.UserDataColor,    Audit3dmFileIcons.UserTextIcon),
            new LegendEntry(Localization.LocalizeString("Smaller Items", 3980),     TreeMapView.SmallerItemsColor, Audit3dmFileIcons.Audit3dmFileIcon),
        };
    }
}
