/*
 * An icon button drawn onto a caller's Graphics, holding its bounds, two bitmaps, tooltip strings,
 * hover and active flags and an optional action delegate. DrawButton paints a translucent,
 * lightened fill and an outline in m_icon_color when is_hover is set, then draws the bitmap chosen
 * by Icon. The caller sets m_rec, the flags and m_action before drawing or calling PerformAction.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace TheSwarm
{
	class SwarmPanelButton
	{
		public delegate void PerformButtonAction();
		internal Rectangle m_rec;
		internal Color m_icon_color;
		internal Bitmap m_icon_active;
		internal Bitmap m_icon_inactive;
		internal string m_tooltip_title;
		internal string m_tooltip_text;
		internal bool is_active;
		internal bool is_hover;
		internal PerformButtonAction m_action;

		internal SwarmPanelButton() { }

		internal SwarmPanelButton(Bitmap icon_active, Bitmap icon_inactive)
		{
			m_icon_active = icon_active;
			m_icon_inactive = icon_inactive;
		}

		internal Bitmap Icon
		{
			get
			{
				// When only one bitmap is set, it is shown whatever is_active says; when both are
				// null the result is null and DrawButton skips the image.
				if (m_icon_active == null) { return m_icon_inactive; }
				if (m_icon_inactive == null) { return m_icon_active; }
				if (is_active) { return m_icon_active; }
				return m_icon_inactive;
			}
		}

		internal void PerformAction()
		{
			if (m_action == null) { return; }
			m_action();
		}

		internal void DrawButton(Graphics G)
		{
			if (is_hover)
			{
				FillOutline(G);
				DrawOutline(G);
			}
			Bitmap bmp = Icon;
			if (bmp != null) { G.DrawImage(bmp, m_rec); }
		}

		private Rectangle Outline
		{
			get
			{
				Rectangle r = m_rec;
				// Grows the rectangle one pixel on every side, then trims width and height by one
				// because DrawRectangle strokes a pixel past its width and height: (10,10,16,16)
				// becomes (9,9,18,18), then (9,9,17,17), framing pixels 9 to 26.
				r.Inflate(1, 1);
				r.Width--;
				r.Height--;
				return r;
			}
		}

		private void DrawOutline(Graphics G)
		{
			Pen P = new Pen(m_icon_color);
			G.DrawRectangle(P, Outline);
			P.Dispose();
		}

		private void FillOutline(Graphics G)
		{
			// Each channel is brightened by half and capped at 255, with alpha 100: R 80 becomes
			// 120, R 200 becomes 300 and is capped to 255.
			double r = 1.5 * m_icon_color.R;  r = Math.Min(r, 255);
			double g = 1.5 * m_icon_color.G;  g = Math.Min(g, 255);
			double b = 1.5 * m_icon_color.B;  b = Math.Min(b, 255);
			Brush B = new SolidBrush(Color.FromArgb(100, (int)r, (int)g, (int)b));
			G.FillRectangle(B, Outline);
			B.Dispose();
		}
	}
}
