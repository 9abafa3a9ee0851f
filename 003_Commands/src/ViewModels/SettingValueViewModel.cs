using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Eto.Drawing;
using Rhino.UI;

namespace Commands.ViewModels
{
  /// <summary>
  /// The model of the setting editor (<c>EditSettingValuePanel</c>): one setting of the Advanced
  /// options page, its value as text, as a colour or as a list of strings; an edit goes to the
  /// setting, which stores it when it reads as the setting's type.
  /// </summary>
  class SettingValueViewModel : ViewModel
  {
    public SettingValueViewModel(EditOptionsViewModel.SettingValue setting)
    {
      Setting = setting;
    }

    public EditOptionsViewModel.SettingValue Setting { get; }

    public string Key => Setting.Key;

    public bool IsStringList => Setting.Type == typeof(string[]);

    public bool IsStringDictionary => Setting.Type == typeof(KeyValuePair<string, string>[]);

    /// <summary>The value as text; after an edit the stored value is shown again (a refused text is undone).</summary>
    public string Value
    {
      get => Setting.Value;
      set
      {
        Setting.Value = value;
        RaisePropertyChanged();
        RaisePropertyChanged(nameof(ColorValue));
        RaisePropertyChanged(nameof(StringListObject));
      }
    }

    public Color? ColorValue
    {
      get => Color.TryParse(Value, out var color) ? color : (Color?)null;
      set => Value = value?.ToHex();
    }

    /// <summary>The strings of a list setting (stored as text separated by semicolons).</summary>
    public List<string> StringListObject
    {
      get => Value?.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries).ToList();
      set => Value = string.Join(";", value ?? new List<string>());
    }

    /// <summary>
    /// The pairs of a string dictionary setting; the options page reads no dictionary settings,
    /// so the list starts empty.
    /// </summary>
    public ObservableCollection<KeyValuePairSetting> StringDictionary { get; } = new ObservableCollection<KeyValuePairSetting>();

    /// <summary>Sets the setting back to its default value, when it has one.</summary>
    public void OnDefaultButtonClicked()
    {
      if (Setting.DefaultValue != null)
        Value = Setting.DefaultValue;
    }
  }
}
