/*
 * A hidden command turns picked text objects into block-attribute field text. After the pick, a
 * dialog shows one editable row per picked object with a key, a prompt and a default value. On OK,
 * each object's rich text is replaced by a UserText formula built from its row. Rows match objects
 * purely by position: the Nth row, in Fields order, goes to the Nth picked object.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System;
using System.Collections.Generic;
using Rhino.UI.Controls;
using Rhino.UI.Forms;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.Hidden)]
    public class ConvertTextToBlockAttribute : Rhino.Commands.Command
    {
        public override string EnglishName => "ConvertTextToBlockAttribute";

        /// <summary>
        /// The filter accepts any text object and ignores the geometry and component index.
        /// </summary>
        private class PickText : GetObject
        {
            public override bool CustomGeometryFilter(RhinoObject rhObject, Rhino.Geometry.GeometryBase geometry, Rhino.Geometry.ComponentIndex componentIndex)
            {
                return null != rhObject as TextObject;
            }
        }

        /// <summary>
        /// Each getter turns an unset backing field into an empty string, so the formula built
        /// later never holds a null part.
        /// </summary>
        private class FieldDef : ViewModel
        {
            private string _key;

            public string Key
            {
                get => _key ?? string.Empty;
                set => SetProperty(value, ref _key);
            }

            private string _prompt;

            public string Prompt
            {
                get => _prompt ?? string.Empty;
                set => SetProperty(value, ref _prompt);
            }
            private string _defaultValue;

            public string DefaultValue
            {
                get => _defaultValue ?? string.Empty;
                set => SetProperty(value, ref _defaultValue);
            }
        }
        private class DialogPanel : Scrollable
        {
            public List<FieldDef> Fields { get; } = new List<FieldDef>();

            /// <summary>
            /// The layout has a header row, then count data rows, then a trailing null row that
            /// takes up the spare height.
            /// </summary>
            public DialogPanel(int count)
            {
                Border = BorderType.None;
                var layout = new RhinoDialogTableLayout(false);

                layout.Rows.Add(new TableRow(
                    NewHeader(LOC.STR("Key", this)),
                    NewHeader(LOC.STR("Prompt", this)),
                    NewHeader(LOC.STR("Default value", this))));

                for (int i = 0; i < count; i++)
                    layout.Rows.Add(NewRow(i + 1));

                layout.Rows.Add(null);
                Content = layout;
            }

            /// <summary>
            /// Index is 1-based. In English, index 2 gives key "key2", prompt "Value for key2" and
            /// default "2".
            /// </summary>
            public TableRow NewRow(int index)
            {
                var def = new FieldDef();
                // Fields must be appended in row order, because RunCommand reads them back by
                // position.
                Fields.Add(def);
                def.Key = string.Format(LOC.STR("key{0}", this), index);
                def.Prompt = string.Format(LOC.STR("Value for key{0}", this), index);
                def.DefaultValue = $"{index}";

                var keyTextBox = NewTextBox(def);
                var promptTextBox = NewTextBox(def);
                var defaultTextBox = NewTextBox(def);

                // Each text box's DataContext is this row's FieldDef, so edits in the dialog are
                // written straight into the matching Fields entry.
                keyTextBox.TextBinding.BindDataContext((FieldDef m) => m.Key);
                promptTextBox.TextBinding.BindDataContext((FieldDef m) => m.Prompt);
                defaultTextBox.TextBinding.BindDataContext((FieldDef m) => m.DefaultValue);

                var tableRow = new TableRow(
                    NewCell(keyTextBox),
                    NewCell(promptTextBox),
                    NewCell(defaultTextBox)
                );
                return tableRow;
            }

            private TableCell NewHeader(string text)
            {
                var label = new StaticAlignedLabel { Text = text, TextAlignment = TextAlignment.Left };
                return NewCell(label);
            }

            private TableCell NewCell(Control control)
            {
                // Every cell scales its width, so the three columns share the dialog width as it
                // is resized.
                return new TableCell(control) { ScaleWidth = true };
            }

            private TextBox NewTextBox(FieldDef def)
            {
                return new TextBox { DataContext = def };
            }
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var go = new PickText();
            go.SetCommandPrompt(LOC.STR("Select text objects to convert to block attributes"));
            // The user must pick at least one object; a maximum of 0 sets no upper limit.
            go.GetMultiple(1, 0);
            if (go.CommandResult() != Result.Success)
                return go.CommandResult();

            // One row is created per picked object, so Fields.Count equals ObjectCount.
            var panel = new DialogPanel(go.ObjectCount);
            var d = new CommandDialog
            {
                Resizable = true,
                Title = LOC.STR("Convert Text To Block Attribute"),
                MinimumSize = new Size(400, 200),
                Content = panel
            };

            // Cancelling the dialog returns before any text is changed.
            var rc = d.ShowModal(RhinoEtoApp.MainWindow);
            if( rc != Result.Success )
                return rc;

            int index = 0;
            foreach (var objref in go.Objects())
            {
                // The index moves forward before the type check, so a skipped object still uses up
                // its row and later objects stay matched to their own rows.
                var field = panel.Fields[index++];
                if (!(objref.Object() is TextObject textObject))
                    continue;
                // With the defaults for row 1 this produces %<UserText("block", "key1", "Value for
                // key1", "1")>%.
                textObject.TextGeometry.RichText = $"%<UserText(\"block\", \"{field.Key}\", \"{field.Prompt}\", \"{field.DefaultValue}\")>%";
                // The edited geometry only reaches the document once it is committed here.
                textObject.CommitChanges();
            }

            doc.Views.Redraw();
            return Result.Success;
        }
    }
}
