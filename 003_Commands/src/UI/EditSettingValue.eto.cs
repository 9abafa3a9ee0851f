/*
 * Builds the editor panel for one persistent setting. The view model's flags pick one of three
 * layouts: a key/value grid for string dictionaries, a list grid with Add and Remove buttons for
 * string lists, or a single typed control for any other setting. The constructor sets DataContext
 * to the model before it builds the content, and each content builder sets Title, which PreLoad
 * later copies to the hosting window. Single-value editors bind two-way to model.Value, or to
 * ColorValue for colours. The list editor keeps its own store and pushes a fresh list back to the
 * model after each change.
 */
using System;
using Eto.Forms;
using Rhino.Resources;
using Rhino.UI;
using Rhino.UI.Controls;
using Commands.ViewModels;
using System.Linq;
using System.Collections.Generic;
using Eto.Drawing;
using System.Text;
using Rhino;
using Rhino.Commands;
using Rhino.Runtime;
using Rhino.UI.Forms;

namespace Commands.UI
{
  class EditSettingValuePanel : Panel
  {
    SettingValueViewModel model;
    string Title { get; set; }

    public EditSettingValuePanel(SettingValueViewModel model)
    {
      // DataContext must be set before the content is built, because the dictionary grid binds its
      // DataStore through BindDataContext.
      DataContext = this.model = model;
      // The dictionary flag is checked first, so a model reporting both a dictionary and a list
      // gets the dictionary editor.
      Content = (model.IsStringDictionary ? CreateDictionaryContent()
        : model.IsStringList ? CreateListContent()
        : CreateSettingContent());
      // Title is only known once a builder has run, and ParentWindow exists only once the panel is
      // hosted, so the title is applied at PreLoad; with no parent window it is dropped.
      PreLoad += (_, __) => { if (ParentWindow is not null) ParentWindow.Title = Title; };
    }

    Control CreateSettingContent()
    {
      Title = Localization.LocalizeString("Edit Setting", 125);
      var resetButton = new Button {
          Text = Localization.LocalizeString("Set To Default", 162)
      };
      resetButton.Click += (_, __) => model.OnDefaultButtonClicked();

      Control customEditorContent = null;
      // The first registered editor type whose CanDisplay accepts the setting type is used; if
      // none does, customEditorContent stays null and its table cell is empty.
      var customEditor = EditOptionsPanel.CreateTypes().FirstOrDefault(r => r.CanDisplay(model.Setting.Type));
      if (customEditor != null)
      {
        // make sure new item has a nice value to start with
        var newSettingValue = new EditOptionsViewModel.SettingValue(model.Setting);
        // The custom editor gets a separate SettingValue seeded with the default, and its
        // DataContext is that object, not model.
        newSettingValue.Value = newSettingValue.DefaultValue;
        // No real grid or cell exists here, so the editor is created with null grid and cell, row
        // 0 and column 1.
        var mycell = new MyCellEventArgs(null, null, 0, 1, newSettingValue);
        customEditorContent = customEditor.OnCreate(mycell);
        customEditorContent.DataContext = newSettingValue;
      }

      return new TableLayout()
      {
        Spacing = new Size(5, 5),
        Rows =
        {
          null, // add some space above key
          new TableRow(
            model.Key,// not localized
            CreateEditControl()
          ),
          new TableRow(
            new TableRow(null, resetButton),
            new TableLayout(
              null,
              customEditorContent,
              null
              )
          ),
          null // add some space below default button
        }
      };
    }

    /// <summary>
    /// Integer setting types show no decimals and step by whole units.
    /// </summary>
    void MakeIntControl(NumericUpDownWithUnitParsing ctl)
    {
      ctl.DecimalPlaces = 0;
      ctl.Increment = 1;
    }

    Control CreateEditControl()
    {
      var type = model.Setting.Type;
      if (model.Setting.IsEnumType)
      {
        var ctl = new DropDown();
        // GetNames and GetValues return members in the same order, so a drop-down index also
        // indexes values. For an enum with values 0, 2 and 5, a stored "5" selects index 2, and
        // picking index 1 writes "2". A parsable integer that matches no member gives index -1.
        ctl.DataStore = Enum.GetNames(model.Setting.Type);
        var values = Enum.GetValues(model.Setting.Type);
        // The setting stores the enum's integer value as text, shown in the drop-down at the
        // member's position. Unparsable text falls back to index 0, and a picked index goes back
        // as that member's value, written as an invariant-culture number.
        ctl.SelectedIndexBinding.Bind(
          Binding.Property(model, (SettingValueViewModel m) => m.Value)
            .Convert(r => int.TryParse(r, out int i) ? Array.IndexOf(values, Enum.ToObject(model.Setting.Type, i)) : 0, r => ((int)values.GetValue(r)).ToString(System.Globalization.CultureInfo.InvariantCulture))
        );
        return ctl;
      }
      if (model.Setting.IsColorType)
      {
        // A null ColorValue is shown as black, and any colour picked is written back as a non-null
        // value, alpha included.
        var ctl = new ColorPicker();
        ctl.AllowAlpha = true;
        ctl.ValueBinding.Bind(
          Binding.Property(model, (SettingValueViewModel m) => m.ColorValue)
            .Convert(c => c ?? Eto.Drawing.Colors.Black, c => (Color?)c)
        );
        return ctl;
      }
      if (model.Setting.IsNumber)
      {
        var ctl = new NumericUpDownWithUnitParsing(true);
        // The range follows the CLR type; for uint the control accepts 0 to 4294967295.
        if (type == typeof(uint))
        {
          MakeIntControl(ctl);
          ctl.MinValue = 0;
          ctl.MaxValue = uint.MaxValue;
        }

        else if (type == typeof(ulong))
        {
          MakeIntControl(ctl);
          ctl.MinValue = 0;
          ctl.MaxValue = ulong.MaxValue;
        }

        else if (type == typeof(int))
        {
          MakeIntControl(ctl);
          ctl.MinValue = int.MinValue;
          ctl.MaxValue = int.MaxValue;
        }

        else if (type == typeof(long))
        {
          MakeIntControl(ctl);
          ctl.MinValue = long.MinValue;
          ctl.MaxValue = long.MaxValue;
        }

        else if (type == typeof(double) || type == typeof(decimal) || type == typeof(float))
        {
          // Floating-point types step by 0.01 and show up to 8 decimals; any other type that
          // IsNumber accepts keeps the control's default step and range.
          ctl.Increment = 0.01;
          ctl.MaximumDecimalPlaces = 8;
        }

        // The control works in double: stored text that TryParseDouble rejects shows as NaN, and
        // each edit is written back as text through PersistentSettingsConverter.ToString, so "3.5"
        // round-trips as 3.5.
        ctl.ValueBinding.Bind(
           Binding.Property(model, (SettingValueViewModel m) => m.Value)// not bound directly encase value is not parsable into a double
            .Convert(
              v => PersistentSettingsConverter.TryParseDouble(v, out double i) ? i : double.NaN,
              v => PersistentSettingsConverter.ToString(v)
              )
          );

        return ctl;
      }

      if (model.Setting.IsDirectory)
      {
        var ctl = new TextBox
        {
          Width = 300
        };
        ctl.TextBinding.Bind(model, m => m.Value, DualBindingMode.TwoWay);
        var selectFolderButton = new Button
        {
          Text = "...",
          MinimumSize = Size.Empty,
        };
        // The dialog opens at the current text; only OK replaces it, and the two-way text binding
        // then carries the new folder into model.Value.
        selectFolderButton.Click += (_, __) =>
        {
          var fd = new SelectFolderDialog
          {
            Directory = ctl.Text
          };
          if (fd.ShowDialog(selectFolderButton) == DialogResult.Ok)
          {
            ctl.Text = fd.Directory;
          }
        };
        return new StackLayout
        {
          Orientation = Orientation.Horizontal,
          Spacing = 5,
          Items =
          {
                    new StackLayoutItem(ctl, expand:true),
                    selectFolderButton
                }
        };
      }

      if (model.Setting.Type == typeof(Guid))
      {
        // limited to not very user-friendly editing by Eto.Forms.MaskedTextBox restrictions. 
        // Observations: 
        // * this is limited to pasting single line things that doesn't contain too many dashes
        // * copy-paste in this context results in inconsistent setting value when used with an "overtype" mode
        // * TextChanging handler is there to restrict input, but when used in "overtype" mode, entry could bypass it resulting in no guid set. 
        // * it's possible to preset all char types in mask ("AAAAAAAA-AAAA-AAAA-AAAA-AAAAAAAAAAAA") but it makes the editing worse
        var ctl = new Eto.Forms.MaskedTextBox(new Eto.Forms.FixedMaskedTextProvider(">AAAAAAAA-AAAA-AAAA-AAAA-AAAAAAAAAAAA")) { 
          Width = 300, 
          Font = EtoFonts.NormalFont,
          InsertMode = Eto.Forms.InsertKeyMode.Overwrite
        };
        
        ctl.TextChanging += (_, e) => {
          // Only user input is filtered: a change is cancelled unless every character is a hex
          // digit, in either case, while text set through the binding passes unchecked.
          e.Cancel = e.FromUser && !e.Text.All(c => hexDigits.IndexOf(c.ToString(), StringComparison.OrdinalIgnoreCase) >= 0);
        };
        ctl.TextBinding.Bind(model, m => m.Value, DualBindingMode.TwoWay);
        return ctl;
      }

      {
        // Any type not matched above is edited as raw text bound two-way to model.Value.
        var ctl = new TextBox
        {
          Width = 250
        };
        ctl.TextBinding.Bind(model, m => m.Value, DualBindingMode.TwoWay);
        return ctl;
      }
    }
    /// <summary>
    /// Looked up with OrdinalIgnoreCase, so lowercase a to f are accepted as well.
    /// </summary>
    private static string hexDigits = "ABCDEF0123456789";

    /// <summary>
    /// Same title copy as the PreLoad handler, in event-handler form.
    /// </summary>
    void SetParentWindowTitle(object sender, EventArgs e)
    {
      if (ParentWindow is not null)
        ParentWindow.Title = Title;
    }

    Control CreateListContent()
    {
      Title = Localization.LocalizeString("Edit List", 163);
      var grid = new GridView
      {
        Size = new Size(400, 300),
        Columns =
        {
          new GridColumn
          {
            HeaderText = Localization.LocalizeString("Value", 164),
            // Need to be able to edit Key (editing methods don't work right now)
            Editable = false,
            DataCell = new TextBoxCell
            {
              // used to bind directly to Value property field (kills models), so make some value binding in code behind instead.
              Binding = Binding.Delegate<string, string>(m => m, (m, v) => m = v)
            }
          }
        }
      };

      // The grid edits this store, not model.StringListObject directly; a null list starts the
      // store empty.
      var store = new DataStoreCollection<string>(model.StringListObject ?? new());

      grid.DataStore = store; // bind things up

      // ToList builds a new list each time, so the model's StringListObject setter sees a whole
      // new value after every change.
      void UpdateList(){ model.StringListObject = store.ToList(); }

      var add = new Button
      {
        Text = Localization.LocalizeString("Add", this, 2237)
      };

      add.Click += (s, e) =>
      {
        var new_text_content = new AddListStringPanel(); 
        var dialog = new CommandDialog
        {
          Title = Localization.LocalizeString("New String", this, 2238),
          ShowHelpButton = false,
          Content = new_text_content
        };
        // Pressing OK with empty text shows a message and cancels the close, so the dialog stays
        // open; other results close normally.
        dialog.Closing += (s1, e1) => {
          if (dialog.Result == Result.Success && string.IsNullOrEmpty(new_text_content.Text.Text)){
            MessageBox.Show(dialog, Localization.LocalizeString("String value can't be empty", this, 2239), MessageBoxType.Information);
            e1.Cancel = true;
          }
        };
        
        // The text is checked again after the dialog closes, so only a non-empty string is added
        // to the store and pushed to the model.
        if (dialog.ShowModal(ParentWindow) == Result.Success && !string.IsNullOrEmpty(new_text_content.Text.Text))
        {
          store.Add(new_text_content.Text.Text);
          UpdateList();
        }
      };

      var del = new Button
      {
        Text = Localization.LocalizeString("Remove", this, 2240),
        // Initial state should be consistent with SelectedItemsChanged as EventArg Value event may not be raised if no change
        Enabled = grid.SelectedRow >= 0
      };

      // Remove is enabled only while a row is selected.
      grid.SelectedItemsChanged += (s, e) => del.Enabled = grid.SelectedRow >= 0; ;

      del.Click += (s, e) =>
      {
        // Selected rows are limited to valid indexes and deduplicated, then removed from the
        // highest index down so earlier removals do not shift later ones. With rows 1 and 3
        // selected out of 5, row 3 goes first; going upward, removing 1 would move the old row 4
        // into slot 3.
        var selection = grid.SelectedRows.Where(r => r >= 0 && r < store.Count).Distinct().ToList();
        if (selection.Count == 0) return;
        del.Enabled = false;
        selection.Sort();
        for (int i = selection.Count - 1; i >= 0; i--)
          store.RemoveAt(selection[i]);
        // Clearing the selection may not raise SelectedItemsChanged, so the button state is
        // recomputed here before the model is updated.
        grid.UnselectAll();
        del.Enabled = grid.SelectedRow >= 0;
        UpdateList();
      };
      var layout =
      new TableLayout
      {
        Padding = 0,
        Spacing = new Size(4, 0),
        Rows =
        {
          new TableRow(add, del, null)
        }
      };

      return new StackLayout
      {
        Spacing = 5,
        Items =
        {
          model.Key,
          new StackLayoutItem(grid, HorizontalAlignment.Stretch, true),
          layout
        }
      };
    }

    Control CreateDictionaryContent()
    {
      Title = Localization.LocalizeString("Edit String Dictionary", 165);
      var grid = new GridView
      {
        Size = new Size(400, 300),
        Columns =
        {
          new GridColumn
          {
            HeaderText = Localization.LocalizeString("Key", 166),
            Editable = true,
            DataCell = new TextBoxCell{
              Binding = Binding.Property<KeyValuePairSetting, string>(m => m.Key)
            }
          },
          new GridColumn
          {
            HeaderText = Localization.LocalizeString("Value", 167),
            Editable = true,
            DataCell = new TextBoxCell{
              Binding = Binding.Property<KeyValuePairSetting, string>(m => m.Value)
            }
          }
        }
      };
      // The grid's rows come from the DataContext's StringDictionary, and edits in either column
      // go through the KeyValuePairSetting Key and Value properties.
      grid.BindDataContext(c => c.DataStore, (SettingValueViewModel m) => m.StringDictionary);
      return
        new StackLayout
        {
          Spacing = 5,
          Items =
          {
            model.Key,
            new StackLayoutItem(grid, HorizontalAlignment.Stretch, true)
          }
        };
    }

    /// <summary>
    /// Lets a custom cell editor be created outside a grid; on Windows it also sets the cell text
    /// colour to the theme's enabled text colour.
    /// </summary>
    class MyCellEventArgs : CellEventArgs
    {
      public MyCellEventArgs(Grid grid, Cell cell, int row, int column, object item, Eto.Forms.CellStates cellState = default, Eto.Forms.Control control = null) : base(grid, cell, row, column, item, cellState, control) {
        if (HostUtils.RunningOnWindows)
          CellTextColor = ThemeSettings.Content.Text.Enabled;
      }
    }

    /// <summary>
    /// Dialog content with one labelled text box; the Add handler reads the public Text field after
    /// the dialog closes.
    /// </summary>
    class AddListStringPanel: Panel{
      
      public TextBox Text;

      public AddListStringPanel(){
        Text = new TextBox { Width = 100 };

        var layout = new TableLayout
        {
          Spacing = RhinoLayout.Spacing(),
          Rows =
          {
            new TableRow(
              Localization.LocalizeString("Value:", this, 2241),
              Text
            )
          }
        };
        Content = layout;
      }
    }

  }
}
