/*
 * Demonstrates Eto data-context binding inside a modal command dialog. ContentPanel places a
 * drop-down above a BottomPanel. Each change of the drop-down selection builds a new
 * BottomViewModel from the chosen text and assigns it as the bottom panel's DataContext.
 * BottomPanel's label binds one way to the Text of whatever BottomViewModel is in its data
 * context. So the label shows the selected item only after the first selection; before that the
 * panel has no view model.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.UI;

namespace Commands.Commands
{
    [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
    public class TestEtoPageDataContext : Rhino.Commands.Command
    {
        public override string EnglishName => "TestEtoPageDataContext";

        protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
        {
            // The using block disposes the dialog after ShowModal returns, and the Result it
            // returns is passed out as the command result.
            using (var dlg = new CommandDialog())
            {
                dlg.Content = new ContentPanel();
                return dlg.ShowModal(RhinoEtoApp.MainWindow);
            }
        }

        class ContentPanel : Panel
        {
            public ContentPanel()
            {
                var bottomPanel = new BottomPanel();
                var dropDown = new DropDown
                {
                    Items = { "One", "Two", "Three" },
                };
                // The selection handler replaces the whole view model rather than setting Text, so
                // the label updates through the DataContext change.
                dropDown.SelectedValueChanged += (s, e) =>
                {
                    if (s is DropDown dd)
                    {
                        // The null-conditional passes null as the text when no item is selected.
                        bottomPanel.DataContext = new BottomViewModel(dd.SelectedValue?.ToString());
                    }
                };

                // The second row gets ScaleHeight, so the bottom panel takes the remaining height
                // while the drop-down row keeps its natural size.
                var layout = new RhinoTableLayout(RhinoLayout.PaddingType.Document, RhinoLayout.SpacingType.None)
                {
                    Rows =
                    {
                        dropDown,
                        new TableRow(new TableCell(bottomPanel, true))
                        {
                            ScaleHeight = true
                        }
                    }
                };

                Content = layout;
            }
        }

        /// <summary>
        /// View model for our bottom panel
        /// </summary>
        class BottomViewModel : ViewModel
        {
            string _text;

            public BottomViewModel(string text)
            {
                _text = text;
            }

            public string Text
            {
                get => _text;
                // SetProperty stores the value in _text through the ViewModel base.
                set => SetProperty(value, ref _text);
            }
        }

        class BottomPanel : Panel
        {
            public BottomPanel()
            {
                var label = new Label();
                // OneWay means label changes never write back to the view model.
                label.TextBinding.BindDataContext<BottomViewModel>(m => m.Text, DualBindingMode.OneWay);

                Content = label;
            }
        }
    }
}
