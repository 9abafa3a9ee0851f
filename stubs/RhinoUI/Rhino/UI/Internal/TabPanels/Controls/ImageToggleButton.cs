// Stand-in for the host's image button that stays pressed: a click toggles its checked state.
using System;
using Eto.Forms;

namespace Rhino.UI.Internal.TabPanels.Controls
{
  public class ImageToggleButton : Button
  {
    bool? m_checked = false;

    /// <summary>Whether a border is drawn around the image (the headless platform draws none).</summary>
    public bool IncludeBorder { get; set; }

    public bool? Checked
    {
      get => m_checked;
      set
      {
        if (m_checked == value) return;
        m_checked = value;
        CheckedChanged?.Invoke(this, EventArgs.Empty);
      }
    }

    public event EventHandler<EventArgs> CheckedChanged;

    public BindableBinding<ImageToggleButton, bool?> CheckedBinding =>
      new BindableBinding<ImageToggleButton, bool?>(this, b => b.Checked, (b, v) => b.Checked = v,
        (b, h) => b.CheckedChanged += h, (b, h) => b.CheckedChanged -= h);

    protected override void OnClick(EventArgs e)
    {
      Checked = !(Checked ?? false);
      base.OnClick(e);
    }
  }
}
