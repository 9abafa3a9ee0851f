// Stand-in for the host's notifications: a message with a severity, optional buttons and,
// when ShowEventId is set, a modal showing.
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Rhino.Runtime.Notifications
{
  public class Notification : INotifyPropertyChanged
  {
    public enum Severity { Default = 0, Debug = 1, Info = 2, Warning = 3, Error = 4, Serious = 5, Critical = 6 }

    public event PropertyChangedEventHandler PropertyChanged;
    void Set<T>(ref T field, T value, [CallerMemberName] string name = null)
    {
      if (Equals(field, value)) return;
      field = value;
      DateUpdated = DateTime.Now;
      PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
    }
    string m_title, m_message, m_description;
    Severity m_severity = Severity.Default;
    public Guid Id { get; } = Guid.NewGuid();
    public string Title { get { return m_title; } set { Set(ref m_title, value); } }
    public string Message { get { return m_message; } set { Set(ref m_message, value); } }
    public string Description { get { return m_description ?? m_title; } set { Set(ref m_description, value); } }
    public Severity SeverityLevel { get { return m_severity; } set { Set(ref m_severity, value); } }
    public DateTime DateUpdated { get; private set; } = DateTime.Now;
    public Guid? ShowEventId { get; set; }
    public string ConfirmButtonTitle { get; set; }
    public string CancelButtonTitle { get; set; }
    public string AlternateButtonTitle { get; set; }
    public Action<ButtonType> ButtonClicked { get; set; }
    /// <summary>Shows the notification in a modal through the handler the host's UI sets; without one, nothing is shown.</summary>
    public void ShowModal() { ShowModalHandler?.Invoke(this); }
    public static Action<Notification> ShowModalHandler { get; set; }
    public override string ToString() { return Title; }
  }
}
