using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Resources;
using Rhino.UI;
using Rhino.UI.Controls;
using System;
using System.IO;

namespace Commands.Commands.Audit3dmFile;

/// <summary>
/// A read-only log view with Copy and Save buttons floating in its top-right corner. The buttons
/// appear on hover, but only once the log is ready.
/// </summary>
public class LegacyLogControl : PixelLayout
{
  private const int IconButtonSize = 22;
  private const int ButtonSpacing = 4;
  private const int OverlayMargin = 6;
  // Reserve room on the right for the TextArea's vertical scrollbar so the
  // buttons sit clear of it.
  private const int ScrollbarReservedWidth = 18;
  /// <summary>
  /// Two icon buttons and the gap between them: 22 * 2 + 4 = 48 pixels.
  /// </summary>
  private const int OverlayPanelWidth = (IconButtonSize * 2) + ButtonSpacing;

  private readonly TextArea m_textArea;
  private readonly StackLayout m_buttonPanel;
  private readonly ImageToolTipButton m_saveButton;
  private readonly ImageToolTipButton m_copyButton;
  private bool m_logReady;
  private UITimer m_ellipsisTimer;
  private string m_ellipsisBaseText;
  private int m_ellipsisDotCount;

  public TextArea TextArea => m_textArea;

  /// <summary>
  /// True when the log is complete. While false, the Save / Copy hover overlay
  /// is suppressed and setting it to false hides any visible buttons.
  /// Setting it to true stops the generating animation.
  /// </summary>
  public bool IsLogReady
  {
    get => m_logReady;
    set
    {
      if (m_logReady == value)
      {
        return;
      }

      m_logReady = value;
      if (!m_logReady && m_buttonPanel.Visible)
      {
        m_buttonPanel.Visible = false;
      }

      if (m_logReady)
      {
        StopGeneratingAnimation();
      }
    }
  }

  public LegacyLogControl()
  {
    m_textArea = new TextArea { ReadOnly = true, Text = string.Empty };

    m_saveButton = new ImageToolTipButton(ResourceIds.SaveSvg,
                                          toolTip: Localization.LocalizeString("Save the legacy audit log to a file on disk", 3659))
    {
      Size = new Size(IconButtonSize, IconButtonSize)
    };
    m_saveButton.Click += OnSaveClick;

    m_copyButton = new ImageToolTipButton(ResourceIds.StandardCopyCtrlCSvg,
                                          toolTip: Localization.LocalizeString("Copy the legacy audit log to the clipboard", 3660))
    {
      Size = new Size(IconButtonSize, IconButtonSize)
    };
    m_copyButton.Click += OnCopyClick;

    m_buttonPanel = new StackLayout
    {
      Orientation = Orientation.Horizontal,
      Spacing = ButtonSpacing,
      Items = { m_copyButton, m_saveButton },
      Visible = false
    };

    Add(m_textArea, 0, 0);
    // Added after the text area so the button panel is drawn on top of it at the same origin.
    Add(m_buttonPanel, 0, 0);

    SizeChanged += OnSizeChanged;

    // Every child is hooked as well, because moving the pointer from the text area onto a button
    // raises a leave on one control and an enter on the other.
    HookHoverEvents(this);
    HookHoverEvents(m_textArea);
    HookHoverEvents(m_buttonPanel);
    HookHoverEvents(m_saveButton);
    HookHoverEvents(m_copyButton);

    // Stops the timer when the control unloads, so it no longer writes to a control that is gone.
    UnLoad += (s, e) => StopGeneratingAnimation();
  }

  /// <summary>
  /// Sets the displayed text and starts a UI-thread ellipsis animation that
  /// cycles the trailing dots on <paramref name="text"/> (0–3) with a 400 ms tick.
  /// Call <see cref="StopGeneratingAnimation"/> before writing the final text.
  /// </summary>
  public void BeginGeneratingAnimation(string text)
  {
    text = text ?? string.Empty;
    m_textArea.Text = text;
    // The dots already on the text seed the count. "Generating..." starts at 3 dots, so the next
    // tick wraps to 0.
    m_ellipsisBaseText = text.TrimEnd('.');
    m_ellipsisDotCount = text.Length - m_ellipsisBaseText.Length;
    // The timer is created once and reused, so repeated calls never attach a second tick handler.
    if (m_ellipsisTimer == null)
    {
      m_ellipsisTimer = new UITimer { Interval = 0.4 };
      m_ellipsisTimer.Elapsed += OnEllipsisTick;
    }
    m_ellipsisTimer.Start();
  }

  /// <summary>
  /// Stops the ellipsis animation. No-op if the animation isn't running.
  /// </summary>
  public void StopGeneratingAnimation()
  {
    m_ellipsisTimer?.Stop();
  }

  private void OnEllipsisTick(object sender, EventArgs e)
  {
    m_ellipsisDotCount = (m_ellipsisDotCount + 1) % 4;
    m_textArea.Text = m_ellipsisBaseText + new string('.', m_ellipsisDotCount);
  }

  private void HookHoverEvents(Control control)
  {
    control.MouseEnter += (s, e) => ShowButtons();

    // Defer the hide check to the next event-loop turn, when Mouse.Position
    // reflects the post-transition location.
    control.MouseLeave += (s, e) => ScheduleHideCheck();
  }

  private void ShowButtons()
  {
    if (!m_logReady)
    {
      return;
    }

    if (!m_buttonPanel.Visible)
    {
      m_buttonPanel.Visible = true;
    }
  }

  private void ScheduleHideCheck()
  {
    Application.Instance.AsyncInvoke(() =>
    {
      // The control may have unloaded before this deferred check runs.
      if (!Loaded)
      {
        return;
      }

      var mouse = Mouse.Position;
      var topLeft = PointToScreen(new PointF(0, 0));
      // The check uses this whole layout's screen bounds, so moving onto the buttons, which lie
      // inside them, keeps the panel visible.
      var bounds = new RectangleF(topLeft, Size);

      if (!bounds.Contains(mouse))
      {
        m_buttonPanel.Visible = false;
      }
    });
  }

  // Hold the overlay panel in the top-right corner of the TextArea, clear of
  // the reserved scrollbar column.
  private void OnSizeChanged(object sender, EventArgs e)
  {
    m_textArea.Size = Size;

    // Clamped to 0 so the panel never goes off the left edge when the control is narrower than 48
    // + 6 + 18 = 72 pixels.
    var panelX = Math.Max(0, Width - OverlayPanelWidth - OverlayMargin - ScrollbarReservedWidth);
    var panelY = OverlayMargin;
    Move(m_buttonPanel, panelX, panelY);
  }

  private void OnSaveClick(object sender, EventArgs e)
  {
    // Falls back to a fixed name when no command instance is available.
    var logFileSafeName = Audit3dmFileCommand.Instance?.LocalName ?? "Audit3dmFile";

    using var dialog = new SaveFileDialog
    {
      Title = Localization.LocalizeString("Save Audit3dmFile Log", 3661),
      Filters = { new FileFilter(Localization.LocalizeString("Text Files (*.txt)", 3662), ".txt") },
      FileName = $"{logFileSafeName}.txt"
    };

    // Falls back to the main window when this control is not yet inside a window.
    var owner = ParentWindow ?? Application.Instance.MainForm;
    if (dialog.ShowDialog(owner) != DialogResult.Ok)
    {
      return;
    }

    var path = dialog.FileName;
    if (string.IsNullOrEmpty(path))
    {
      return;
    }

    try
    {
      // A write failure is reported in a message box instead of being thrown out of the click
      // handler.
      File.WriteAllText(path, m_textArea.Text ?? string.Empty);
    }
    catch (Exception ex)
    {
      Dialogs.ShowMessage(
        string.Format(Localization.LocalizeString("Unable to save log to \"{0}\":\n{1}", 3663), path, ex.Message),
        Localization.LocalizeString("Save Error", 3664),
        ShowMessageButton.OK,
        ShowMessageIcon.Error);
    }
  }

  private void OnCopyClick(object sender, EventArgs e)
  {
    Clipboard.Instance.Text = m_textArea.Text ?? string.Empty;
  }
}
