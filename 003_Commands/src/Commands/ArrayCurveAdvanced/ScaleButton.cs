/*
 * Button that flips between uniform (1D) and non-uniform (3D) scale mode on each click, showing
 * the matching icon. It starts in 3D mode and raises ScaleModeChanged only on a real change.
 * ScaleBinding connects the mode to Eto data binding through that event.
 */
using System;
using Eto.Drawing;
using Rhino.Resources;
using Rhino.Resources.Assets;
using Rhino.UI;
using Eto.Forms;
namespace Commands.Commands.ArrayCurveAdvanced;

/// <summary>
/// Toggle between uniform (1D) and non-uniform (3D) scaling.
/// <see cref="IsScale1D"/> == true means the button shows its Scale1D icon;
/// pressing the button flips the mode.
/// </summary>
public sealed class ScaleButton : Button
{
    public event EventHandler<EventArgs> ScaleModeChanged;

    private readonly Image m_ico_scale_3d = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.Svg_Scale3DSvg, new Size(24, 24));
    private readonly Image m_ico_scale_1d = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.Svg_Scale1DSvg, new Size(24, 24));
    private bool m_is_scale_1d;

    public ScaleButton()
    {
        m_is_scale_1d = false;
        Image = m_ico_scale_3d;
        Click += (_, _) => IsScale1D = !IsScale1D;

        ToolTip = Localization.LocalizeString
        (
            "Toggle uniform / non-uniform",
            2703
        );
    }
    public bool IsScale1D
    {
        get => m_is_scale_1d;
        set
        {
            // An unchanged value returns here with no icon swap or event, so a binding writing the
            // same value back triggers no further notification.
            if (m_is_scale_1d == value)
                return;
            m_is_scale_1d = value;
            Image = m_is_scale_1d ? m_ico_scale_1d : m_ico_scale_3d;
            ScaleModeChanged?.Invoke(this, EventArgs.Empty);
        }
    }
    /// <summary>
    /// Each read of this property builds a new binding. It gets and sets IsScale1D and subscribes
    /// to ScaleModeChanged for change notification.
    /// </summary>
    public BindableBinding<ScaleButton, bool> ScaleBinding => new
    (
        this,
        c => c.IsScale1D,
        (c, v) => c.IsScale1D = v,
        (c, h) => c.ScaleModeChanged += h,
        (c, h) => c.ScaleModeChanged -= h
    );
}
