/*
 * Image button that flips a locked/unlocked flag on each click. It swaps between the closed and
 * open lock icons and raises UnlockedChanged only when the flag really changes. UnlockedBinding
 * exposes the flag to Eto data binding through that event.
 */
using System;
using Eto.Drawing;
using Rhino.Resources;
using Rhino.Resources.Assets;
using Rhino.UI.Controls;
namespace Commands.Commands.ArrayCurveAdvanced;
public sealed class LockButton : ImageButton
{
    public event EventHandler<EventArgs> UnlockedChanged;
    private readonly Image m_img_locked = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.Svg_LockSmallClosedSvg, new Size(16, 16));
    private readonly Image m_img_unlocked = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.Svg_LockSmallOpenSvg, new Size(16, 16));
    private bool m_unlocked;
    public LockButton()
    {
        m_unlocked = false;
        Image = m_img_locked;
        Click += (_, _) => Unlocked = !Unlocked;
    }
    public bool Unlocked
    {
        get => m_unlocked;
        set
        {
            // Assigning the current value returns here without an event, so a value written back
            // through the binding causes no extra notification.
            if (m_unlocked == value)
                return;
            m_unlocked = value;
            Image = m_unlocked ? m_img_unlocked : m_img_locked;
            UnlockedChanged?.Invoke(this, EventArgs.Empty);
        }
    }
    public Eto.Forms.BindableBinding<LockButton, bool> UnlockedBinding => new
    (
        this,
        c => c.Unlocked,
        (c, v) => c.Unlocked = v,
        (c, h) => c.UnlockedChanged += h,
        (c, h) => c.UnlockedChanged -= h
    );
}
