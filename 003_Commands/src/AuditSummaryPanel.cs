/*
 * Builds a read-only summary view of a 3dm audit as an Eto panel. Bold, localized captions are
 * paired with value labels that start empty or at "0". The value labels are exposed as settable
 * properties, so other code can assign their Text after the panel exists. The constructor
 * assembles everything once. Each caption and value pair goes into a horizontal StackLayout, the
 * pairs stack into vertical columns, and four columns sit in a single-row TableLayout wrapped in a
 * Scrollable, which becomes the panel's Content. Nothing is recomputed later; updating the display
 * means assigning Text on the exposed labels.
 */
using rg = Rhino.Geometry;
using System;
using System.Security.Principal;
using Eto.Forms;
using Rhino;
using Rhino.FileIO;
using Rhino.Runtime;
using System.Runtime.CompilerServices;

namespace Commands
{
    namespace Commands.Audit3dmFile
    {
        /// <summary>
        /// Declared inside a nested namespace, so its full name falls under
        /// Commands.Commands.Audit3dmFile, the same namespace that AuditViewModel uses.
        /// </summary>
        public class AuditSummaryPanel : Panel
        {
            /// <summary>
            /// Value shown beside the "3dm Version" caption at the top of the first column; its
            /// Text stays an empty string until a caller sets it.
            /// </summary>
            public Label FileVersionValueLabel { get; set; }

            /// <summary>
            /// The app name, URL and details labels form one block in the first column, with a
            /// spacer line above and below.
            /// </summary>
            public Label AppNameValueLabel { get; set; }

            public Label AppURLValueLabel { get; set; }

            public Label AppDetailsValueLabel { get; set; }

            /// <summary>
            /// The created on/by pair and the last edited on/by pair fill the second column, with a
            /// spacer after each pair.
            /// </summary>
            public Label CreatedOnValueLabel { get; set; }

            public Label CreatedByValueLabel { get; set; }

            public Label LastEditedOnValueLabel { get; set; }

            public Label LastEditedByValueLabel { get; set; }

            /// <summary>
            /// Placed in the last row of the second column, below the second spacer.
            /// </summary>
            public Label RevisionCountValueLabel { get; set; }

            /// <summary>
            /// Placed in the last row of the first column under the "Total file size" caption,
            /// after the second spacer.
            /// </summary>
            public Label FileSizeValueLabel { get; set; }

            /// <summary>
            /// Starts at "0" rather than empty, as do the other three size and delta labels, so
            /// these fields show a number before any value is assigned.
            /// </summary>
            public Label LegacyAuditFileSizeValueLabel { get; set; }

            /// <summary>
            /// Red text, built next to a red "Δ = " caption rather than a bold localized one.
            /// </summary>
            public Label LegacyToFileSizeDeltaValueLabel { get; set; }

            public Label AuditFileSizeValueLabel { get; set; }

            public Label AuditToFileSizeDeltaValueLabel { get; set; }

            /// <summary>
            /// Multi-line text under the "Issues" caption in the third column; word wrapping lets a
            /// long summary break into several lines instead of widening the column.
            /// </summary>
            public Label AuditCommandSummaryLabel { get; set; }

            /// <summary>
            /// Set up the same way as the issues label, under the "Notes" caption in the fourth
            /// column.
            /// </summary>
            public Label NotesValueLabel { get; set; }


            /// <summary>
            /// Every label must exist before the StackLayout Items initializers that reference it,
            /// so all labels are created first and the layouts afterwards. Because each public
            /// label property is assigned here, none of them is null once construction returns.
            /// </summary>
            public AuditSummaryPanel()
            {

                // Every bold caption follows one recipe: LocalizeString with its numeric id, a
                // trailing ": ", and the bold system font. The value label that follows uses the
                // default font, so captions and values read apart.
                var felabel0 = new Label
                {
                    Text = Rhino.UI.Localization.LocalizeString("3dm Version", 3487) + ": "
                    , Font = new Eto.Drawing.Font(Eto.Drawing.SystemFont.Bold)
                    , TextAlignment = TextAlignment.Left
                };

                // Starts with an empty string, so the row shows only its caption until a caller
                // fills it in.
                FileVersionValueLabel = new Label
                {
                    Text = ""
                    , TextAlignment = TextAlignment.Left

                };

                var felabel1 = new Label
                {
                    Text = Rhino.UI.Localization.LocalizeString("App Name", 3488) + ": "
                    , Font = new Eto.Drawing.Font(Eto.Drawing.SystemFont.Bold)
                    , TextAlignment = TextAlignment.Left
                };

                AppNameValueLabel = new Label
                {
                    Text = ""
                    , TextAlignment = TextAlignment.Left

                };

                var felabel2 = new Label
                {
                    Text = Rhino.UI.Localization.LocalizeString("App URL", 3489) + ": "
                    , Font = new Eto.Drawing.Font(Eto.Drawing.SystemFont.Bold)
                    , TextAlignment = TextAlignment.Left
                };

                AppURLValueLabel = new Label
                {
                    Text = ""
                    , TextAlignment = TextAlignment.Left

                };

                var felabel3 = new Label
                {
                    Text = Rhino.UI.Localization.LocalizeString("App Details", 3490) + ": "
                    , Font = new Eto.Drawing.Font(Eto.Drawing.SystemFont.Bold)
                    , TextAlignment = TextAlignment.Left
                };

                AppDetailsValueLabel = new Label
                {
                    Text = ""
                    , TextAlignment = TextAlignment.Left

                };

                var felabel4 = new Label
                {
                    Text = Rhino.UI.Localization.LocalizeString("Created On", 3491) + ": "
                    , Font = new Eto.Drawing.Font(Eto.Drawing.SystemFont.Bold)
                    , TextAlignment = TextAlignment.Left
                };

                CreatedOnValueLabel = new Label
                {
                    Text = ""
                    , TextAlignment = TextAlignment.Left

                };

                var felabel5 = new Label
                {
                    Text = Rhino.UI.Localization.LocalizeString("Created By", 3492) + ": "
                    , Font = new Eto.Drawing.Font(Eto.Drawing.SystemFont.Bold)
                    , TextAlignment = TextAlignment.Left
                };

                CreatedByValueLabel = new Label
                {
                    Text = ""
                    , TextAlignment = TextAlignment.Left

                };

                var felabel6 = new Label
                {
                    Text = Rhino.UI.Localization.LocalizeString("Last Edited On", 3493) + ": "
                    , Font = new Eto.Drawing.Font(Eto.Drawing.SystemFont.Bold)
                    , TextAlignment = TextAlignment.Left
                };

                LastEditedOnValueLabel = new Label
                {
                    Text = ""
                    , TextAlignment = TextAlignment.Left

                };

                var felabel7 = new Label
                {
                    Text = Rhino.UI.Localization.LocalizeString("Last Edited By", 3494) + ": "
                    , Font = new Eto.Drawing.Font(Eto.Drawing.SystemFont.Bold)
                    , TextAlignment = TextAlignment.Left
                };

                LastEditedByValueLabel = new Label
                {
                    Text = ""
                    , TextAlignment = TextAlignment.Left

                };

                var felabel8 = new Label
                {
                    Text = Rhino.UI.Localization.LocalizeString("Revision Count", 3495) + ": "
                    , Font = new Eto.Drawing.Font(Eto.Drawing.SystemFont.Bold)
                    , TextAlignment = TextAlignment.Left
                };

                RevisionCountValueLabel = new Label
                {
                    Text = ""
                    , TextAlignment = TextAlignment.Left

                };

                var felabel9 = new Label
                {
                    Text = Rhino.UI.Localization.LocalizeString("Total file size", 3496) + ": "
                    , Font = new Eto.Drawing.Font(Eto.Drawing.SystemFont.Bold)
                    , TextAlignment = TextAlignment.Left
                };

                FileSizeValueLabel = new Label
                {
                    Text = ""
                    , TextAlignment = TextAlignment.Left

                };

                var felabel10 = new Label
                {
                    Text = Rhino.UI.Localization.LocalizeString("Legacy Audit file size", 3497) + ": "
                    , Font = new Eto.Drawing.Font(Eto.Drawing.SystemFont.Bold)
                    , TextAlignment = TextAlignment.Left
                };

                // Starts at "0", so the size field shows a number even before real sizes are set.
                LegacyAuditFileSizeValueLabel = new Label
                {
                    Text = "0"
                    , TextAlignment = TextAlignment.Left

                };

                // Unlike the other captions, this one is not localized and not bold; its text and
                // the value label after it are drawn in red.
                var felabel11 = new Label
                {
                    Text = "Δ = ", TextColor = Eto.Drawing.Colors.Red
                    , TextAlignment = TextAlignment.Left
                };

                LegacyToFileSizeDeltaValueLabel = new Label
                {
                    Text = "0", TextColor = Eto.Drawing.Colors.Red
                    , TextAlignment = TextAlignment.Left

                };

                var felabel12 = new Label
                {
                    Text = Rhino.UI.Localization.LocalizeString("Audit file size", 3498) + ": "
                    , Font = new Eto.Drawing.Font(Eto.Drawing.SystemFont.Bold)
                    , TextAlignment = TextAlignment.Left
                };

                AuditFileSizeValueLabel = new Label
                {
                    Text = "0"
                    , TextAlignment = TextAlignment.Left

                };

                var felabel13 = new Label
                {
                    Text = "Δ = ", TextColor = Eto.Drawing.Colors.Red
                    , TextAlignment = TextAlignment.Left
                };

                AuditToFileSizeDeltaValueLabel = new Label
                {
                    Text = "0", TextColor = Eto.Drawing.Colors.Red
                    , TextAlignment = TextAlignment.Left

                };


                var felabel14 = new Label
                {
                    Text = Rhino.UI.Localization.LocalizeString("Issues", 3499) + ": "
                    , Font = new Eto.Drawing.Font(Eto.Drawing.SystemFont.Bold)
                    , TextAlignment = TextAlignment.Left

                };

                // Word wrap with a starting Width of 100 lets the text break across lines inside
                // its cell. VerticalAlignment.Top keeps short text at the top of the cell.
                AuditCommandSummaryLabel = new Label
                {
                    Text = ""
                    ,
                    TextAlignment = TextAlignment.Left,
                    VerticalAlignment = VerticalAlignment.Top,
                    Wrap = WrapMode.Word

                    , Width = 100


                };

                var felabel15 = new Label
                {
                    Text = Rhino.UI.Localization.LocalizeString("Notes", 3500) + ": "
                    , Font = new Eto.Drawing.Font(Eto.Drawing.SystemFont.Bold)
                    , TextAlignment = TextAlignment.Left

                };

                NotesValueLabel = new Label
                {
                    Text = ""
                    ,
                    TextAlignment = TextAlignment.Left,
                    VerticalAlignment = VerticalAlignment.Top,
                    Wrap = WrapMode.Word

                    , Width = 100


                };

                // Each row is a horizontal StackLayout holding the caption and then the value, so
                // the value sits right after the caption's text.
                var layout10Col0Row0 = new StackLayout
                {
                    Orientation = Orientation.Horizontal,
                    Items = { felabel0, FileVersionValueLabel }
                };

                var layout10Col0Row1 = new StackLayout
                {
                    Orientation = Orientation.Horizontal,
                    Items = { felabel1, AppNameValueLabel }
                };

                var layout10Col0Row2 = new StackLayout
                {
                    Orientation = Orientation.Horizontal,
                    Items = { felabel2, AppURLValueLabel }
                };

                var layout10Col0Row3 = new StackLayout
                {
                    Orientation = Orientation.Horizontal,
                    Items = { felabel3, AppDetailsValueLabel }
                };

                // Although named Row4, this row pairs felabel9 ("Total file size") with
                // FileSizeValueLabel, so here the caption index and the row index differ.
                var layout10Col0Row4 = new StackLayout
                {
                    Orientation = Orientation.Horizontal,
                    Items = { felabel9, FileSizeValueLabel }
                };

                // Column 0 stacks the rows as: version, spacer, app name, URL, details, spacer,
                // total size. With scaleWidth true this cell, like the other three, takes a share
                // of any extra table width.
                var layout10Col0 = new TableCell(
                                new StackLayout
                                {
                                    Orientation = Orientation.Vertical,
                                    Items =
                {
                    layout10Col0Row0,
                    BlankLine(),
                    layout10Col0Row1,
                    layout10Col0Row2,
                    layout10Col0Row3,
                    BlankLine(),
                    layout10Col0Row4
                }
                                }, scaleWidth: true);

                // Column 1 stacks the created on/by pair, a spacer, the last edited on/by pair,
                // another spacer, and then the revision count.
                var layout10Col1Row0 = new StackLayout
                {
                    Orientation = Orientation.Horizontal,
                    Items = { felabel4, CreatedOnValueLabel }
                };

                var layout10Col1Row1 = new StackLayout
                {
                    Orientation = Orientation.Horizontal,
                    Items = { felabel5, CreatedByValueLabel }
                };

                var layout10Col1Row2 = new StackLayout
                {
                    Orientation = Orientation.Horizontal,
                    Items = { felabel6, LastEditedOnValueLabel }
                };

                var layout10Col1Row3 = new StackLayout
                {
                    Orientation = Orientation.Horizontal,
                    Items = { felabel7, LastEditedByValueLabel }
                };

                var layout10Col1Row4 = new StackLayout
                {
                    Orientation = Orientation.Horizontal,
                    Items = { felabel8, RevisionCountValueLabel }
                };

                var layout10Col1 = new TableCell(
                                new StackLayout
                                {
                                    Orientation = Orientation.Vertical,
                                    Items =
                {
                    layout10Col1Row0,
                    layout10Col1Row1,
                    BlankLine(),
                    layout10Col1Row2,
                    layout10Col1Row3,
                    BlankLine(),
                    layout10Col1Row4
                }
                                }, scaleWidth: true);

                var layout10Col2Row0Sub0 = new TableCell(new StackLayout
                {
                    Orientation = Orientation.Horizontal,
                    Items = { felabel10, LegacyAuditFileSizeValueLabel }
                });

                var layout10Col2Row0Sub1 = new TableCell(new StackLayout
                {
                    Orientation = Orientation.Horizontal,
                    Items = { felabel12, AuditFileSizeValueLabel }
                });


                // HorizontalContentAlignment.Stretch widens the caption and the wrapped label to
                // the column's width, so the word wrap follows the cell rather than the label's
                // starting Width.
                var layout10Col2 = new TableCell(
                    new StackLayout
                    {
                        Orientation = Orientation.Vertical,
                        HorizontalContentAlignment = HorizontalAlignment.Stretch,
                        Items =
                {
                    felabel14, AuditCommandSummaryLabel
                }
                    }, scaleWidth: true);

                // The Notes column is built exactly like the Issues column: a caption above a
                // word-wrapped label that is stretched to the column width.
                var layout10Col3 = new TableCell(
                    new StackLayout
                    {
                        Orientation = Orientation.Vertical,
                        HorizontalContentAlignment = HorizontalAlignment.Stretch,
                        Items =
                {
                    felabel15, NotesValueLabel
                }
                    }, scaleWidth: true);

                // ⇧ Build a new Scrollable wrapper:
                var scroll = new Scrollable
                {
                    Border = BorderType.None,
                    ExpandContentWidth = true,
                    ExpandContentHeight = false  // we only want vertical scroll
                };

                // A single row holds the four columns. Spacing puts 25 between columns and 8
                // vertically, and Padding adds 8 around the edge. The table becomes the
                // Scrollable's Content. Because that Scrollable expands content width but not
                // height, the columns follow the panel's width and a tall table scrolls
                // vertically.
                var summaryTable = new TableLayout
                {
                    Padding = 8,
                    Spacing = new Eto.Drawing.Size(25, 8),
                    Rows =
                {
                    new TableRow(
                        layout10Col0,
                        layout10Col1,
                        layout10Col2, layout10Col3
                    )
                }
                };

                // ⇧ Put the TableLayout inside that Scrollable's Content:
                scroll.Content = summaryTable;

                // Finally—make our panel's Content this.scroll:
                Content = scroll;
            }

            /// <summary>
            /// Creates the spacer rows for the column stacks. A new Label is returned on every call
            /// because an Eto control can belong to only one container, so each spacer in the
            /// layouts needs its own instance.
            /// </summary>
            private static Label BlankLine()
            {
                var lbl = new Label();
                lbl.Text = " ";
                return lbl;
            }

        }


    }


}
