/*
 * Collects one text value for each attribute field of a block definition, either by command-line
 * prompts or by a modal dialog of text boxes. Both paths return the values in the same order as
 * the fields and give every field that shares a key the same value. The dialog builds one view
 * model per field but shows a row only for the first field of each key. After the dialog closes,
 * the shown values are copied onto the hidden repeats.
 */
using Rhino.DocObjects;
using Rhino.Input;
using static Rhino.Runtime.TextFields;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.UI.ViewModels;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Commands.Commands.Insert
{
    class BlockAttributesPanel : Eto.Forms.Scrollable
    {
        /// <summary>
        /// Static, and replaced by a new dialog on every ShowCommandDialog call.
        /// </summary>
        private static CommandDialog g_dialog = new CommandDialog();
        /// <summary>
        /// Holds the editable text for one field, seeded with the field's default value. Changes go
        /// through SetProperty, so a bound TextBox refreshes when FieldButtonClick writes a new
        /// value.
        /// </summary>
        public class ValueViewModel : ViewModel
        {
            string _value;
            public ValueViewModel(InstanceAttributeField field)
            {
                _value = field.DefaultValue;
            }
            public string Value
            {
                get => _value;
                set => SetProperty(value, ref _value);
            }
        }
        /// <summary>
        /// One entry per field, in field order, including fields whose row is hidden.
        /// </summary>
        public List<ValueViewModel> Values { get; } = new List<ValueViewModel>();
        /// <summary>
        /// Maps each field key to the indexes in Values of every field with that key. The first
        /// index is the field whose row is shown.
        /// </summary>
        public Dictionary<string, List<int>> Keys { get; } = new Dictionary<string, List<int>>();

        public BlockAttributesPanel(IEnumerable<InstanceAttributeField> fields)
        {
            Border = Eto.Forms.BorderType.None;
            var layout = new RhinoDialogTableLayout(false);
            foreach(var field in fields)
            {
                // FromField returns null for a repeated key, so only the first field of each key
                // gets a row.
                var row = FromField(field);
                if (row is not null)
                    layout.Rows.Add(row);
            }
            layout.Rows.Add(null);
            Content = layout;
        }

        public static Rhino.Commands.Result GetAttributeValues(bool useDialog, InstanceDefinition instanceDefinition, out List<string> values)
        {
            if (useDialog == false)
            {
                return ScriptGetAttributeValues(instanceDefinition, out values);
            }
            return ShowCommandDialog(instanceDefinition, out values);
        }

        /// <summary>
        /// Prompts once per distinct key and reuses that answer for later fields with the same key.
        /// For example, keys A, B, A give two prompts and the values a, b, a. A null answer is
        /// stored as an empty string.
        /// </summary>
        public static Rhino.Commands.Result ScriptGetAttributeValues(InstanceDefinition instanceDefinition, out List<string> values)
        {
            values = new List<string>();
            InstanceAttributeField[] fields = Rhino.Runtime.TextFields.GetInstanceAttributeFields(instanceDefinition);
            Dictionary<string, string> tf = new Dictionary<string, string>();
            foreach(var field in fields)
            {
                if(tf.TryGetValue(field.Key, out string value))
                {
                    values.Add(value ?? string.Empty);
                }
                else
                {
                    string val = field.DefaultValue;
                    var result = RhinoGet.GetString(FieldPrompt(field), true, ref val);
                    // Nothing means the user accepted the default without typing, so it counts as
                    // an answer. Any other result stops the loop and is returned, and values keeps
                    // only the answers gathered so far.
                    if(result == Rhino.Commands.Result.Success || result == Rhino.Commands.Result.Nothing)
                    {
                        values.Add(val ?? string.Empty);
                        tf[field.Key] = val;
                    }
                    else
                    {
                        return result;
                    }
                }
            }

            return Rhino.Commands.Result.Success;
        }

        public static Rhino.Commands.Result ShowCommandDialog(InstanceDefinition instanceDefinition, out List<string> values)
        {
            values = new List<string>();
            InstanceAttributeField[] fields = Rhino.Runtime.TextFields.GetInstanceAttributeFields(instanceDefinition);
            // A null or empty field array skips the dialog and returns Nothing with an empty list.
            if ((fields?.Length ?? 0) < 1)
                return Rhino.Commands.Result.Nothing;

            var panel = new BlockAttributesPanel(fields);
            g_dialog = new CommandDialog
            {
                Resizable = true,
                Title = Localization.LocalizeString("Block Attributes", 1552),
                Content = panel
            };
            var result = g_dialog.ShowModal(RhinoEtoApp.MainWindow);
            // If the dialog is not accepted, its result is returned with values still empty.
            if (result != Rhino.Commands.Result.Success)
                return result;

            // check for repeated keys to set their value to the key thats showing at the dialog
            foreach (var kvp in panel.Keys)
            {
                // Hidden repeats still hold their defaults. For example, Keys["A"] = [0, 2] makes
                // Values[2] the same object as Values[0], so the text typed in the shown row is
                // used for both fields.
                if(kvp.Value.Count > 1)
                {   
                    foreach(var item in kvp.Value)
                    {
                        panel.Values[item] = panel.Values[kvp.Value[0]];
                    }
                }
            }

            foreach (var v in panel.Values)
                values.Add(v.Value);
            return Rhino.Commands.Result.Success;
        }

        void FieldButtonClick(int index)
        {
            // An index outside Values is ignored.
            if (index < 0 || index >= Values.Count)
                return;
            var vm = new TextFieldViewModel(Rhino.RhinoDoc.ActiveDoc, false);
            var tf = Rhino.UI.Controls.TextFieldPanel.CreateDialog(vm, null);
            var result = tf.ShowModal(RhinoEtoApp.MainWindow);
            if (result != Rhino.Commands.Result.Success)
                return;
            // Only an accepted text-field dialog changes the value. The binding then shows the
            // built format string in the row's TextBox.
            Values[index].Value = vm.CalculateFinalFormatString();
        }

        Eto.Forms.TableRow FromField(InstanceAttributeField field)
        {
            var text = new Eto.Forms.TextBox();
            text.TextBinding.BindDataContext((ValueViewModel m) => m.Value, Eto.Forms.DualBindingMode.TwoWay);
            // The view model and its index are registered before the repeat check. This keeps the
            // indexes in Values lined up with the field array even for fields that get no row.
            var vm = new ValueViewModel(field);
            Values.Add(vm);
            int index = Values.Count - 1;
            if(Keys.TryGetValue(field.Key, out var indexList) == false)
                Keys[field.Key] = indexList = new List<int>();
            indexList.Add(index);

            if (indexList.Count > 1)
                return null;
                
            text.DataContext = vm;
            var btn = new Rhino.UI.Controls.ImageButton
            {
                ToolTip = Rhino.UI.Localization.LocalizeString("Text fields", this, 1385),
                Image = Rhino.Resources.Assets.Rhino.Eto.Bitmaps.TryGet(Rhino.Resources.ResourceIds.Svg_textFunctionSvg, new Eto.Drawing.Size(16, 16))
            };
            // Makes the button square.
            btn.Width = btn.Height;
            // The lambda captures this row's index, so the text-field result goes to the matching
            // view model.
            btn.Click += (sender, e) => this.PushPickButton((s, e2) => FieldButtonClick(index));
            return new Eto.Forms.TableRow(
                new Eto.Forms.TableCell(new Eto.Forms.Label { Text = FieldPrompt(field), VerticalAlignment = Eto.Forms.VerticalAlignment.Top }),
                new Eto.Forms.TableCell(text, true) { ScaleWidth = true },
                btn
            );
        }

        /// <summary>
        /// Uses the field's prompt, or its key when the prompt is null, empty or whitespace.
        /// </summary>
        static string FieldPrompt(InstanceAttributeField field)
        {
            if (!string.IsNullOrWhiteSpace(field.Prompt))
                return field.Prompt;
            return field.Key;
        }
    }
}
