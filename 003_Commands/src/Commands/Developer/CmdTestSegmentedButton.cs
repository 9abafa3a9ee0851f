/*
 * Opens a hidden test dialog with a two-segment button and two plain buttons, all wired by data
 * binding to one shared model. The bold segment runs the model's value command, while the italic
 * segment's selected and enabled states follow two notifying properties. The plain buttons invert
 * those states, and each value change pops a message box.
 */
using System;
using System.ComponentModel;

using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

using Eto.Forms;
using Eto.Drawing;
using Rhino.UI;
using System.Windows.Input;
using Rhino.Display;

namespace Commands.Commands.Developer
{
    /// <summary>
    /// Only ItalicSet and ItalicEnabled raise PropertyChanged; bold state lives inside the value
    /// command, which carries its own change notification.
    /// </summary>
    class TestSegmentedModel : INotifyPropertyChanged
    {
        private ValueCommand<bool> _boldCommand;
        private bool _italicSet;
        /// <summary>
        /// Starts true so the italic segment is clickable when the dialog opens.
        /// </summary>
        private bool _italicEnabled = true;
        private RelayCommand _toggleEnabledCommand;
        private RelayCommand _toggleValuesCommand;

        public event PropertyChangedEventHandler PropertyChanged;

        public TestSegmentedModel()
        {
            _boldCommand = new ValueCommand<bool>();
            _boldCommand.ValueChanged += BoldCommand_ValueChanged;

            // The values command is built eagerly here, while the enabled command is built on
            // first read of its property; either way each getter returns one shared instance.
            _toggleValuesCommand = new RelayCommand(ToggleValues);
        }

        void BoldCommand_ValueChanged(object sender, EventArgs e)
        {
            MessageBox.Show(string.Format("Bold changed: {0}", _boldCommand.Value));
        }

        public IValueCommand<bool> BoldCommand => _boldCommand;

        public bool ItalicSet
        {
            get { return _italicSet; }
            set
            {
                // The equality check keeps a binding write-back of an unchanged value from showing
                // the message box or raising the event again.
                if (_italicSet != value)
                {
                    _italicSet = value;
                    MessageBox.Show(string.Format("Italic changed: {0}", _italicSet));
                    PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ItalicSet)));
                }
            }
        }

        public bool ItalicEnabled
        {
            get { return _italicEnabled; }
            set
            {
                if (_italicEnabled != value)
                {
                    _italicEnabled = value;
                    PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ItalicEnabled)));
                }
            }
        }

        public bool IsBold
        {
            get { return _boldCommand.Enabled; }
            set { _boldCommand.Enabled = value; }
        }

        public ICommand ToggleEnabledCommand => _toggleEnabledCommand ?? (_toggleEnabledCommand = new RelayCommand(ToggleEnabled));

        void ToggleEnabled()
        {
            // Both flags flip together, e.g. from enabled/enabled to disabled/disabled.
            _boldCommand.Enabled = !_boldCommand.Enabled;
            ItalicEnabled = !ItalicEnabled;
        }

        public ICommand ToggleValuesCommand => _toggleValuesCommand ?? (_toggleValuesCommand = new RelayCommand(ToggleValues));

        void ToggleValues()
        {
            // Each flip goes through a setter that shows its own message box, so one click shows
            // two boxes, bold first.
            _boldCommand.Value = !_boldCommand.Value;
            ItalicSet = !ItalicSet;
        }

    }

    [CommandStyle(Style.Hidden)]
    public class TestSegmentedButton : Rhino.Commands.Command
    {
        public override string EnglishName => "TestSegmentedButton";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var boldButton = new ButtonSegmentedItem
            {
                Text = "Bold"
            };
            // These bindings resolve against the model once it is set as the dialog's DataContext
            // and flows down to its children.
            boldButton.BindDataContext(b => b.Command, (TestSegmentedModel m) => m.BoldCommand);

            // you can also use data binding to bind the selected or enabled property
            var italicButton = new ButtonSegmentedItem
            {
                Text = "Italic"
            };
            italicButton.BindDataContext(b => b.Selected, (TestSegmentedModel m) => m.ItalicSet);
            italicButton.BindDataContext(b => b.Enabled, (TestSegmentedModel m) => m.ItalicEnabled);

            // Multiple mode lets bold and italic be selected at the same time.
            var segmentedButton = new SegmentedButton
            {
                SelectionMode = SegmentedSelectionMode.Multiple
            };

            segmentedButton.Items.Add(boldButton);
            segmentedButton.Items.Add(italicButton);

            var toggleEnabled = new Button { Text = "Toggle Enabled" };
            toggleEnabled.BindDataContext(c => c.Command, (TestSegmentedModel m) => m.ToggleEnabledCommand);

            var toggleValues = new Button { Text = "Toggle Values" };
            toggleValues.BindDataContext(c => c.Command, (TestSegmentedModel m) => m.ToggleValuesCommand);

            var layout = new DynamicLayout();
            layout.BeginCentered();
            // The null entries act as stretching spacers on each side, centering the controls in
            // each row.
            layout.AddSeparateRow(null, toggleEnabled, toggleValues, null);
            layout.AddSeparateRow(null, segmentedButton, null);
            layout.EndCentered();

            // Setting DataContext here gives every bound control in the layout the same model
            // instance.
            var dialog = new Dialog
            {
                ClientSize = new Size(200, 200),
                Resizable = true,
                Content = layout,
                DataContext = new TestSegmentedModel()
            };

            // ShowModal blocks until the dialog closes; the command reports success however it was
            // closed.
            dialog.ShowModal(RhinoEtoApp.MainWindow);


            return Result.Success;
        }
    }
}
