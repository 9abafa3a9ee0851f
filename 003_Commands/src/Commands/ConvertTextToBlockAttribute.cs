/*
 * Replaces the content of chosen text objects with a UserText field expression that reads a key
 * from the block the text sits in. The command picks text objects through PickText, then
 * DialogPanel builds one editable row per picked object, pre-filled from that object's plain text,
 * where the user sets key, prompt and default value. After the dialog returns Success, rows are
 * matched back to objects purely by position, so the panel and the commit loop must enumerate
 * picker.Objects() in the same order.
 */
using System;
using System.Collections.Generic;
using Eto.Drawing;
using Eto.Forms;
using Command = Rhino.Commands.Command;
using Eto.Serialization.Xaml;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;

namespace Commands.Commands
{
    public class ConvertTextToBlockAttribute : Command
    {
        public override string EnglishName => LOC.COMMANDNAME(nameof(ConvertTextToBlockAttribute));

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            using (var picker = new PickText())
            {
                picker.SetCommandPrompt(Localization.LocalizeString("Select text objects to convert to block attributes", 1176));
                // Requires at least one text object with no upper limit; the outcome is read
                // through CommandResult rather than the return value.
                picker.GetMultiple(1, 0);
                if (picker.CommandResult() != Result.Success)
                {
                    return picker.CommandResult();
                }
                // The panel is built only after a successful selection, so it gets one row per
                // selected object.
                var panel = new DialogPanel(picker);
                var dlg = new CommandDialog
                {
                    Resizable = true,
                    Title = Localization.LocalizeString("Convert Text to Block Attribute", 1177),
                    MinimumSize = new Eto.Drawing.Size(400, 0),
                    Content = panel
                };
                var result = dlg.ShowModal(RhinoEtoApp.MainWindow);
                if (result != Result.Success)
                {
                    return result;
                }
                // i walks panel.Fields in the order the panel added its rows, which depends on
                // Objects() yielding the same sequence both times.
                var i = 0;
                foreach (var objRef in picker.Objects())
                {
                    var field = panel.Fields[i++];
                    var textObject = objRef.Object() as TextObject;
                    // The edited values go verbatim into the quoted arguments; for example key
                    // "Name", empty prompt and default "x" give %<UserText("block", "Name", "",
                    // "x")>%.
                    textObject.TextGeometry.RichText = $"%<UserText(\"block\", \"{field.Key}\", \"{field.Prompt}\", \"{field.DefaultValue}\")>%";
                    // CommitChanges writes the modified text geometry back to the document object.
                    textObject.CommitChanges();
                }
                doc.Views.Redraw();
                return Result.Success;
            }
        }

        /// <summary>
        /// Restricts picking to TextObject instances, whatever geometry they carry.
        /// </summary>
        class PickText : GetObject
        {
            public override bool CustomGeometryFilter(RhinoObject rhObject, Rhino.Geometry.GeometryBase geometry, Rhino.Geometry.ComponentIndex componentIndex)
            {
                return rhObject is TextObject;
            }
        }

        /// <summary>
        /// Row model bound to the text boxes; each getter turns null into an empty string so
        /// bindings and the field expression built from these values never see null.
        /// </summary>
        class FieldDef : ViewModel
        {
            string _key;
            public string Key
            {
                get { return _key ?? string.Empty; }
                set { SetProperty(value, ref _key); }
            }

            string _prompt;
            public string Prompt
            {
                get { return _prompt ?? string.Empty; }
                set { SetProperty(value, ref _prompt); }
            }

            string _defaultValue;
            public string DefaultValue
            {
                get { return _defaultValue ?? string.Empty; }
                set { SetProperty(value, ref _defaultValue); }
            }
        }

        class DialogPanel : Scrollable
        {
            public List<FieldDef> Fields { get; } = new List<FieldDef>();
            public DialogPanel(PickText getter)
            {
                Border = BorderType.Bezel;

                var layout = new RhinoDialogTableLayout(rectangular: false);

                /* header row */
                layout.Rows.Add(new TableRow(
                    NewHeader(Localization.LocalizeString("Key", this, 1178)),
                    NewHeader(Localization.LocalizeString("Prompt", this, 1179)),
                    NewHeader(Localization.LocalizeString("Default value", this, 1180))
                    ));

                // The 1-based index names generated keys, so a blank third text yields the
                // localized form of "key3".
                int i = 0;
                foreach (var objRef in getter.Objects())
                {
                    var textObject = objRef.Object() as TextObject;
                    layout.Rows.Add(NewRow(textObject?.TextGeometry?.PlainText, i + 1));
                    ++i;
                }
                layout.Rows.Add(null); // expand

                Content = layout;
            }

            /// <summary>
            /// Non-blank text becomes the trimmed key with an empty prompt, while blank or null
            /// text gets a generated key and prompt; for example "  Title " gives key "Title" and
            /// prompt "". Fields is appended in row order, which the commit loop relies on.
            /// </summary>
            TableRow NewRow(string text, int index)
            {
                var def = new FieldDef
                {
                    Key = string.IsNullOrWhiteSpace(text) ? string.Format(Localization.LocalizeString("key{0}", this, 1181), index) : text.Trim(),
                    Prompt = string.IsNullOrWhiteSpace(text) ? string.Format(Localization.LocalizeString("Value for key{0}", this, 1182), index) : string.Empty
                };
                Fields.Add(def);

                // All three boxes share the same FieldDef as data context, and their two-way
                // bindings push edits back into it, which is what the command reads after the
                // dialog closes.
                var text1 = NewTextBox(def);
                var text2 = NewTextBox(def);
                var text3 = NewTextBox(def);

                text1.TextBinding.BindDataContext((FieldDef m) => m.Key, DualBindingMode.TwoWay);
                text2.TextBinding.BindDataContext((FieldDef m) => m.Prompt, DualBindingMode.TwoWay);
                text3.TextBinding.BindDataContext((FieldDef m) => m.DefaultValue, DualBindingMode.TwoWay);

                return new TableRow(NewCell(text1), NewCell(text2), NewCell(text3));
            }

            TableCell NewHeader(string text)
            {
                var label = new StaticAlignedLabel
                {
                    TextAlignment = TextAlignment.Left,
                    Text = text
                };
                return NewCell(label);
            }

            TableCell NewCell(Control control)
            {
                // ScaleWidth lets the three columns share extra width as the resizable dialog
                // grows.
                return new TableCell(control) { ScaleWidth = true };
            }

            TextBox NewTextBox(FieldDef def)
            {
                return new TextBox
                {
                    DataContext = def
                };
            }
        }
    }

}
