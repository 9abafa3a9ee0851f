using Rhino.UI;

namespace Commands.ViewModels
{
  /// <summary>One entry of a string dictionary setting, as a row of the setting editor.</summary>
  class KeyValuePairSetting : ViewModel
  {
    string m_key;
    string m_value;

    public string Key { get => m_key; set => SetProperty(value, ref m_key); }

    public string Value { get => m_value; set => SetProperty(value, ref m_value); }
  }
}
