/*
 * View model holding one string; it raises a property change notification only when an assigned
 * value actually differs.
 */
using System;
using Rhino.UI;

namespace Commands.ViewModels
{
  public class TextWrapViewModel : ViewModel
  {
    private string m_textstring = string.Empty;

    public string TextString
    {
      get { return m_textstring; }
      set
      {
        // Uses ordinal comparison, so a change in letter case alone still counts as a change and
        // notifies.
        if (string.Equals(value, m_textstring, StringComparison.Ordinal))
          return;
        m_textstring = value;
        RaisePropertyChanged(() => TextString);
      }
    }
  }
}
