/*
 * Lays out a collection of swarm entries on a disc and draws them as labelled dots or icons over a
 * warped background grid, with clickable tool buttons and delayed hover tooltips. Each sort
 * command first places every entry in unit-disc polar coordinates from its colour, name or author.
 * A pairwise repulsion solver then pushes overlapping entries apart while keeping them between
 * radius 0.3 and 1.0. The record's remap converts those positions to pixels, and the grid is
 * rebuilt so it bends toward the mapped entries. Mouse moves update the hovered button or entry
 * and restart a short timer, and the tick shows a tooltip only if the cursor has stayed still
 * since then.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Text;
using System.Linq;
using System.Windows.Forms;

using Rhino.Geometry;

namespace TheSwarm
{
  /// <summary>
  /// Holds one SwarmRecord plus all view state. The shared sort and display modes decide how
  /// positions are recomputed on every resize, toggle or record change.
  /// </summary>
  class SwarmPanel : DBPanel
  {
    /// <summary>
    /// One-shot hover delay for tooltips. Its interval is set to 250 ms in the constructor, and it
    /// is stopped and restarted on every cursor move.
    /// </summary>
    internal Timer m_timer = new Timer();
    /// <summary>
    /// Screen-space cursor position captured when the timer was last started. TimerTick compares it
    /// with the current position to detect a still cursor.
    /// </summary>
    internal System.Drawing.Point m_cursor_at_timer_start;
    internal SwarmRecord m_swarm;

    /// <summary>
    /// Entry under the cursor. MouseMove clears it whenever a button is hit, so at most one of this
    /// and m_hover_button drives the tooltip.
    /// </summary>
    internal SwarmEntry m_hover_entry;

    internal SwarmPanelButton m_hover_button;
    internal List<SwarmPanelButton> m_buttons;

    /// <summary>
    /// Grid paths owned by the panel. CreateBackgroundGrid disposes them before every rebuild.
    /// </summary>
    internal List<GraphicsPath> m_grid;

    /// <summary>
    /// Positions in m_buttons, assigned in SetupButtons to match the order in which buttons are
    /// added.
    /// </summary>
    private int idx_new;
    private int idx_login;
    private int idx_hue;
    private int idx_name;
    private int idx_author;
    private int idx_search;
    private int idx_icon;
    /// <summary>
    /// Records how many solver iterations the last DistributeObjects call ran, at most 300.
    /// </summary>
    private int solver_steps;

    /// <summary>
    /// Starts as Hue to match the hue button that SetupButtons marks active.
    /// </summary>
    internal SortMode m_sortmode = SortMode.Hue;
    /// <summary>
    /// Dot mode corresponds to the display button being active; DisplayToggle keeps these two
    /// inverse-linked.
    /// </summary>
    internal DisplayMode m_drawmode = DisplayMode.Dot;

    #region Constructor

    public SwarmPanel()
    {
      InitializeComponent();
      // The button list is built before mouse and paint handlers are attached, because those
      // handlers iterate it.
      SetupButtons();

      Paint += new PaintEventHandler(SwarmPanel_Paint);
      SizeChanged += new EventHandler(SwarmPanel_SizeChanged);
      MouseMove += new MouseEventHandler(SwarmPanel_MouseMove);
      MouseDown += new MouseEventHandler(SwarmPanel_MouseDown);
      MouseLeave += new EventHandler(SwarmPanel_MouseLeave);

      // The timer stays idle until the first cursor move starts it.
      m_timer.Enabled = false;
      m_timer.Interval = 250;
      m_timer.Tick += new EventHandler(TimerTick);
    }

    private void SetupButtons()
    {
      // New entry & login
      m_buttons = new List<SwarmPanelButton>();
      idx_new = 0;
      idx_login = 1;
      m_buttons.Add(new SwarmPanelButton(TheSwarm.Properties.Resources.Tools_New, TheSwarm.Properties.Resources.Tools_New_Inactive));
      m_buttons.Add(new SwarmPanelButton(TheSwarm.Properties.Resources.Tools_Login, TheSwarm.Properties.Resources.Tools_Login_Inactive));
      m_buttons[idx_new].m_tooltip_title = "New Entry";
      m_buttons[idx_new].m_tooltip_text = "Create new Swarm database entry from scratch.";
      m_buttons[idx_login].m_tooltip_title = "Edit Account";
      m_buttons[idx_login].m_tooltip_text = "Edit your Swarm login account details.";
      m_buttons[idx_new].m_icon_color = Color.FromArgb(200, 50, 50);
      m_buttons[idx_login].m_icon_color = m_buttons[idx_new].m_icon_color;
      m_buttons[idx_new].m_action = new SwarmPanelButton.PerformButtonAction(ToolsNew);

      // Sort & search
      idx_hue = 2;
      idx_name = 3;
      idx_author = 4;
      idx_search = 5;
      m_buttons.Add(new SwarmPanelButton(TheSwarm.Properties.Resources.Sort_Hue, TheSwarm.Properties.Resources.Sort_Hue_Inactive));
      m_buttons.Add(new SwarmPanelButton(TheSwarm.Properties.Resources.Sort_Name, TheSwarm.Properties.Resources.Sort_Name_Inactive));
      m_buttons.Add(new SwarmPanelButton(TheSwarm.Properties.Resources.Sort_Author, TheSwarm.Properties.Resources.Sort_Author_Inactive));
      m_buttons.Add(new SwarmPanelButton(TheSwarm.Properties.Resources.Sort_Search, TheSwarm.Properties.Resources.Sort_Search_Inactive));
      m_buttons[idx_hue].m_tooltip_title = "Sort by Hue";
      m_buttons[idx_hue].m_tooltip_text = "Sort the Swarm by icon hue and saturation.";
      m_buttons[idx_name].m_tooltip_title = "Sort by Name";
      m_buttons[idx_name].m_tooltip_text = "Sort the Swarm by project name.";
      m_buttons[idx_author].m_tooltip_title = "Sort by Author";
      m_buttons[idx_author].m_tooltip_text = "Sort the Swarm by project author.";
      m_buttons[idx_search].m_tooltip_title = "Search the Swarm";
      m_buttons[idx_search].m_tooltip_text = "Search the Swarm for project or author properties.";
      m_buttons[idx_hue].m_icon_color = Color.FromArgb(75, 190, 15);
      m_buttons[idx_name].m_icon_color = m_buttons[idx_hue].m_icon_color;
      m_buttons[idx_author].m_icon_color = m_buttons[idx_hue].m_icon_color;
      m_buttons[idx_search].m_icon_color = m_buttons[idx_hue].m_icon_color;
      m_buttons[idx_hue].m_action = new SwarmPanelButton.PerformButtonAction(SortHue);
      m_buttons[idx_name].m_action = new SwarmPanelButton.PerformButtonAction(SortName);
      m_buttons[idx_author].m_action = new SwarmPanelButton.PerformButtonAction(SortAuthor);
      // Marked active to match the default m_sortmode.
      m_buttons[idx_hue].is_active = true;

      // Display mode
      idx_icon = 6;
      m_buttons.Add(new SwarmPanelButton(TheSwarm.Properties.Resources.Display_IconMode, TheSwarm.Properties.Resources.Display_IconMode_Inactive));
      m_buttons[idx_icon].m_tooltip_title = "Project Display";
      m_buttons[idx_icon].m_tooltip_text = "Toggle between icon and colour display.";
      m_buttons[idx_icon].m_icon_color = Color.FromArgb(80, 120, 220);
      m_buttons[idx_icon].m_action = new SwarmPanelButton.PerformButtonAction(DisplayToggle);
      // For this button, active means Dot mode, not Icon mode.
      m_buttons[idx_icon].is_active = true;

    }

    private void InitializeComponent()
    {
      this.SuspendLayout();
      // 
      // SwarmPanel
      // 
      this.ResumeLayout(false);
    }
    #endregion

    #region Interface
    /// <summary>
    /// Assigning a record lays it out immediately with the current sort mode. That recomputes
    /// positions, remaps them to pixels and rebuilds the grid.
    /// </summary>
    public SwarmRecord SwarmRecord
    {
      get
      {
        return m_swarm;
      }
      set
      {
        m_swarm = value;
        ApplySorting();
      }
    }
    internal SortMode SortMode { get { return m_sortmode; } }
    internal DisplayMode DisplayMode { get { return m_drawmode; } }

    /// <summary>
    /// Centre of the panel in client pixels, used as the disc origin for remapping and drawing.
    /// </summary>
    internal PointF Center { get { return new PointF((float)this.Width * 0.5f, (float)this.Height * 0.5f); } }
    /// <summary>
    /// Disc radius in pixels: the smaller half-dimension minus a 30 px margin. For example, a
    /// 400×300 panel gives 150 − 30 = 120.
    /// </summary>
    internal float Radius { get { return Math.Min(this.Width * 0.5f, this.Height * 0.5f) - 30.0f; } }

    /// <summary>
    /// Relaxes unit-disc positions so entries stop overlapping. The spacing is converted from
    /// pixels to disc units: with Radius 120, rad = 15/120 = 0.125, so pairs closer than 0.25
    /// (about 30 px) repel. Icon mode uses 17 px for the larger images.
    /// </summary>
    internal void DistributeObjects()
    {
      if (m_swarm == null)
        return;

      // Jitters first because entries given identical coordinates, such as equal names, would
      // otherwise have no direction to separate along.
      RandomizeObjects();

      double rad = 15.0 / Radius;
      if (m_drawmode == DisplayMode.Icon)
        rad = 17.0 / Radius;

      solver_steps = 0;
      // Runs up to 300 passes with growing step size: damping 0.25 for passes 1–99, 0.5 for
      // 100–199, and 1.0 after that. The loop stops early once no pair overlaps.
      for (int i = 1; i <= 300; i++)
      {
        solver_steps++;
        double dampen = 1.0;
        if (i < 100)
          dampen = 0.25;
        else if (i < 200)
          dampen = 0.5;
        if (!DisperseObjects(rad, dampen))
          break;
          
        // Pulls entries back into the 0.3–1.0 annulus after every push, so repulsion cannot
        // scatter them off the disc.
        ConstrainObjects();
      }
    }
    private void RandomizeObjects()
    {
      if (m_swarm == null)
        return;

      // A fixed seed makes the jitter, and so the final layout, repeat exactly for the same input.
      // Each offset is within ±5e-13.
      Random rnd = new Random(472);
      foreach (SwarmEntry entry in m_swarm.m_entries)
      {
        double du = 1e-12 * (rnd.NextDouble() - 0.5);
        double dv = 1e-12 * (rnd.NextDouble() - 0.5);
        entry.m_gui.pos.X += du;
        entry.m_gui.pos.Y += dv;
      }
    }
    /// <summary>
    /// Checks every pair once and returns true if any pair is closer than 2·rad. Forces are summed
    /// into vf and applied afterwards, so every entry moves at the same time and list order does
    /// not bias the result. Each overlapping pair is pushed apart by rad − 0.48·d along their
    /// joining line, each side moving the opposite way. For example, rad 0.1 and d 0.05 push each
    /// entry by 0.076.
    /// </summary>
    private bool DisperseObjects(double rad, double dampen)
    {
      bool rc = false;
      if (m_swarm == null)
        return rc;
      if (m_swarm.m_entries.Count < 2)
        return rc;

      var vf = new Vector3d[m_swarm.m_entries.Count];

      for (int i = 0; i < vf.Length - 1; i++)
      {
        for (int j = (i + 1); j < vf.Length; j++)
        {
          var pi = m_swarm.m_entries[i].m_gui.pos;
          var pj = m_swarm.m_entries[j].m_gui.pos;
          var d = pi.DistanceTo(pj);
          if (d >= 2.0 * rad)
            continue;
          // Clamps the distance away from zero. Exactly coincident entries still get a zero
          // direction here, which is why RandomizeObjects runs first.
          if (d <= 1e-32)
            d = 1e-32;
          rc = true;
          var vd = pj - pi;
          vd.Unitize();
          vd *= (rad - 0.48 * d);
          vf[i] += (-vd);
          vf[j] += vd;
        }
      }

      // Caps each entry's total push at rad so a crowded entry cannot jump far, then scales it by
      // the damping for this pass.
      for (int i = 0; i < vf.Length; i++)
      {
        if (vf[i].Length > rad)
        {
          vf[i].Unitize();
          vf[i] *= rad;
        }
        vf[i] *= dampen;
      }

      for (int i = 0; i < vf.Length; i++)
        m_swarm.m_entries[i].m_gui.pos += vf[i];

      return rc;
    }
    private bool ConstrainObjects()
    {
      return ConstrainObjects(true, true);
    }
    /// <summary>
    /// Snaps entries beyond the unit circle onto it and lifts entries inside radius 0.3 out to 0.3,
    /// always forcing z to 0. Returns true if any entry moved.
    /// </summary>
    private bool ConstrainObjects(bool inner, bool outer)
    {
      if (m_swarm == null)
        return false;

      bool rc = false;
      double inner_distance = 0.3;
      double outer_distance = 1.0;

      foreach (SwarmEntry entry in m_swarm.m_entries)
      {
        var p = new Vector3d(entry.m_gui.pos);
        var d = p.Length;
        if (outer && d > outer_distance)
        {
          rc = true;
          p.Unitize();
          entry.m_gui.pos = new Point3d(p.X, p.Y, 0.0);
        }
        else if (inner && d < inner_distance)
        {
          rc = true;
          p.Unitize();
          p *= inner_distance;
          entry.m_gui.pos = new Point3d(p.X, p.Y, 0.0);
        }
      }
      return rc;
    }
    
    /// <summary>
    /// Recomputes positions for the current mode. Search mode and any unlisted mode only remap the
    /// existing positions.
    /// </summary>
    public void ApplySorting()
    {
      switch (m_sortmode)
      {
      case SortMode.Hue:
        SortHue();
        return;
      case SortMode.Name:
        SortName();
        return;
      case SortMode.Author:
        SortAuthor();
        return;
      case SortMode.Search:
      default:
        RemapEntries();
        return;
      }
    }
    /// <summary>
    /// Hands the pixel Center and Radius to the record. Painting and hit-testing below read each
    /// entry's m_gui.map and m_gui.rec as pixel data.
    /// </summary>
    internal void RemapEntries()
    {
      if (m_swarm != null)
        m_swarm.RemapEntries(Center, Radius);

      // Recreate background grid
      CreateBackgroundGrid();
    }
    /// <summary>
    /// Builds a lattice with points every 20 px, reaching 50 px past each client edge so warped
    /// edges still cover the panel. pts holds one list per x column, and every column has the same
    /// number of rows.
    /// </summary>
    internal void CreateBackgroundGrid()
    {
      // Dispose of background grid.
      if (m_grid != null)
      {
        foreach (System.Drawing.Drawing2D.GraphicsPath path in m_grid)
          path.Dispose();
        m_grid.Clear();
        m_grid = null;
      }

      if (m_swarm == null)
        return;

      int DX = 20;
      // Create background grid.
      var pts = new List<List<Point3d>>();
      // For example, a 200 px wide client gives x values from −50 to 240, which is 15 columns.
      for (int i = this.ClientRectangle.X - 50; i < this.ClientRectangle.Right + 50; i += DX)
      {
        List<Point3d> L_pts = new List<Point3d>();
        for (int j = this.ClientRectangle.Y - 50; j < this.ClientRectangle.Bottom + 50; j += DX)
        {
          Point3d p = new Point3d(i, j, 0.0);

          // Deform the grid.
          p = DeformParticle(p);
          L_pts.Add(p);
        }
        pts.Add(L_pts);
      }
      m_grid = new List<GraphicsPath>();
      // Each column becomes a vertical polyline.
      for (int i = 0; i < pts.Count; i++)
      {
        PointF[] LL_pts = new PointF[pts[i].Count];
        for (int j = 0; j < pts[i].Count; j++)
          LL_pts[j] =  new PointF(Convert.ToSingle(pts[i][j].X), Convert.ToSingle(pts[i][j].Y));
        GraphicsPath path = new GraphicsPath();
        path.AddLines(LL_pts);
        m_grid.Add(path);
      }
      // Each row becomes a smooth curve through the same row index of every column.
      for (int i = 0; i < pts[0].Count; i++)
      {
        PointF[] LL_pts = new PointF[pts.Count];
        for (int j = 0; j < pts.Count; j++)
          LL_pts[j] = new PointF(Convert.ToSingle(pts[j][i].X), Convert.ToSingle(pts[j][i].Y));
        GraphicsPath path = new GraphicsPath();
        path.AddCurve(LL_pts);
        m_grid.Add(path);
      }
    }
    /// <summary>
    /// Pulls a grid point toward every mapped entry within 100 px using a cosine falloff weight of
    /// 0.2·(0.5·cos(π·d/100)+0.5). The weight is 0.2 at d=0, 0.1 at d=50 and 0 at d=100, so a point
    /// 50 px away moves 5 px toward that entry. Pulls from several entries add up. m_swarm must be
    /// non-null, which the caller checks.
    /// </summary>
    private Point3d DeformParticle(Point3d p)
    {
      Vector3d dir = Vector3d.Zero;
      double max_dis = 100.0;
      for (int i = 0; i < m_swarm.m_entries.Count; i++)
      {
        Vector3d dif = m_swarm.m_entries[i].m_gui.map - p;
        double dis = dif.Length;
        if (dis > max_dis)
          continue;
        var v = (0.5 * Math.Cos(Math.PI * dis / max_dis) + 0.5);
        v *= 0.2;
        dif *= v;
        dir += dif;
      }
      return p + dir;
    }

    /// <summary>
    /// Places 24 px square buttons with a 5 px margin on a 29 px pitch: New and Login top-left, the
    /// sort row bottom-left, and the display toggle bottom-right.
    /// </summary>
    private void LayoutButtons()
    {
      if (m_buttons == null)
        return;

      // New
      m_buttons[idx_new].m_rec = new Rectangle(this.ClientRectangle.Left + 5, this.ClientRectangle.Top + 5, 24, 24);
      // Rectangle is a value type, so this copy is shifted without moving the New button.
      m_buttons[idx_login].m_rec = m_buttons[idx_new].m_rec;
      m_buttons[idx_login].m_rec.X += 29;

      // Sort
      m_buttons[idx_hue].m_rec = new Rectangle(this.ClientRectangle.Left + 5, this.ClientRectangle.Bottom - 29, 24, 24);
      m_buttons[idx_name].m_rec = m_buttons[idx_hue].m_rec;
      m_buttons[idx_name].m_rec.X += 29;
      m_buttons[idx_author].m_rec = m_buttons[idx_name].m_rec; 
      m_buttons[idx_author].m_rec.X += 29;
      m_buttons[idx_search].m_rec = m_buttons[idx_author].m_rec;
      m_buttons[idx_search].m_rec.X += 29;

      // Icon mode
      m_buttons[idx_icon].m_rec = new Rectangle(this.ClientRectangle.Right - 29, this.ClientRectangle.Bottom - 29, 24, 24);
    }
    #endregion

    #region Commands
    /// <summary>
    /// Maps hue (0–360°) to an angle and the square root of saturation to a radius, so pale colours
    /// sit near the centre. The 0.3 floor matches the inner constraint. Hue 0 lies on +Y and larger
    /// hues rotate toward −X. For example, hue 90 with saturation 0.25 gives r 0.5 at (−0.5, 0).
    /// </summary>
    internal void SortHue()
    {
      // Invalidates before the null check so the button-state change still repaints when there is
      // no record.
      this.Invalidate();

      m_sortmode = SortMode.Hue;
      m_buttons[idx_hue].is_active = true;
      m_buttons[idx_name].is_active = false;
      m_buttons[idx_author].is_active = false;
      m_buttons[idx_search].is_active = false;

      if (m_swarm == null)
        return;

      foreach (SwarmEntry entry in m_swarm.m_entries)
      {
        Color c = entry.m_project.Color;
        double rad = Math.PI * (c.GetHue() / 180.0);
        double r = Math.Pow(c.GetSaturation(), 0.5);
        r = Math.Max(r, 0.3);
        entry.m_gui.pos = new Point3d(r * -Math.Sin(rad), r * Math.Cos(rad), 0.0);
      }
      
      DistributeObjects();
      RemapEntries();
      this.Invalidate();
    }
    internal void SortName()
    {
      this.Invalidate();

      m_sortmode = SortMode.Name;
      m_buttons[idx_hue].is_active = false;
      m_buttons[idx_name].is_active = true;
      m_buttons[idx_author].is_active = false;
      m_buttons[idx_search].is_active = false;

      if (m_swarm == null)
        return;

      // StringToCoordinate turns the name into an angle and radius. Unlike the hue sort, the Y
      // term here is negated.
      foreach (SwarmEntry entry in m_swarm.m_entries)
      {
        string s = entry.m_project.Name;
        double rad;
        double r;
        SwarmStringSorter.StringToCoordinate(s, out rad, out r);
        r = Math.Max(r, 0.3);
        entry.m_gui.pos = new Point3d(r * -Math.Sin(rad), r * -Math.Cos(rad), 0.0);
      }

      DistributeObjects();
      RemapEntries();
      this.Invalidate();
    }
    internal void SortAuthor()
    {
      this.Invalidate();

      m_sortmode = SortMode.Author;
      m_buttons[idx_hue].is_active = false;
      m_buttons[idx_name].is_active = false;
      m_buttons[idx_author].is_active = true;
      m_buttons[idx_search].is_active = false;

      if (m_swarm == null)
        return;

      foreach (SwarmEntry entry in m_swarm.m_entries)
      {
        // Uses at most two author characters followed by the project name. Entries therefore
        // cluster by author prefix, then spread by project name.
        string s = entry.m_author.Name;
        if (s.Length > 2)
          s = s.Substring(0, 2);
        s += entry.m_project.Name;
        double rad;
        double r;
        SwarmStringSorter.StringToCoordinate(s, out rad, out r);
        r = Math.Max(r, 0.3);
        entry.m_gui.pos = new Point3d(r * -Math.Sin(rad), r * -Math.Cos(rad), 0.0);
      }

      DistributeObjects();
      RemapEntries();
      this.Invalidate();
    }

    /// <summary>
    /// Opens the editor modally. On OK with a returned entry, it appends the entry and re-sorts so
    /// the entry gets a position. In Search mode nothing is laid out again.
    /// </summary>
    internal void ToolsNew()
    {
      var dlg = new SwarmItemEditor();
      if (dlg.ShowDialog() != DialogResult.OK)
        return;

      var se = dlg.SwarmEntry;
      if (se == null)
        return;

      m_swarm.m_entries.Add(se);
      switch (m_sortmode)
      {
      default:
        break;
      case SortMode.Hue:
        SortHue();
        break;
      case SortMode.Name:
        SortName();
        break;
      case SortMode.Author:
        SortAuthor();
        break;
      }
    }
    /// <summary>
    /// Flips between Dot and Icon. It re-sorts because the solver spacing differs between the two
    /// modes (15 px vs 17 px).
    /// </summary>
    internal void DisplayToggle()
    {
      var m = DisplayMode;
      if (m == DisplayMode.Dot)
      {
        m_drawmode = DisplayMode.Icon;
        m_buttons[idx_icon].is_active = false;
      }
      else
      {
        m_drawmode = DisplayMode.Dot;
        m_buttons[idx_icon].is_active = true;
      }
      ApplySorting();
      this.Invalidate();
    }
    #endregion


    #region Events
    /// <summary>
    /// Stops itself, so each cursor rest shows at most one tooltip. Any tooltip this panel owns is
    /// cleared, and a new one appears only if the screen cursor has not moved since the timer
    /// started.
    /// </summary>
    private void TimerTick(object sender, EventArgs e)
    {
      m_timer.Stop();
      if (SwarmTooltip.IsOwner(this))
        SwarmTooltip.Clear();


      var pos = System.Windows.Forms.Cursor.Position;
      if (pos != m_cursor_at_timer_start)
        return;

      if (m_hover_button != null)
      {
        SwarmTooltip.SetTooltip(this, m_hover_button.m_tooltip_title, m_hover_button.m_tooltip_text, null, m_hover_button.m_icon_active);
        SwarmTooltip.Tag = m_hover_button;
      }
      else if (m_hover_entry != null)
      {
        var sb = new StringBuilder();
        sb.AppendLine(String.Format("Author: {0}", m_hover_entry.m_author.FullName));
        // Shows 0.2·m_rate rounded to a whole number. For example, m_rate 23 gives 4.6, shown as
        // "5".
        sb.AppendLine(String.Format("Rating: {0:0} out of 5", 0.2 * m_hover_entry.m_project.m_rate));

        SwarmTooltip.SetTooltip(this, m_hover_entry.m_project.Name, m_hover_entry.m_project.Description, sb.ToString(), m_hover_entry.m_project.m_icon);
        SwarmTooltip.Tag = m_hover_entry;
      }
    }
    /// <summary>
    /// Drops hover state when the cursor leaves and repaints only if something was hovered.
    /// </summary>
    private void SwarmPanel_MouseLeave(object sender, EventArgs e)
    {
      if (m_hover_button != null)
      {
        m_hover_button.is_hover = false;
        m_hover_button = null;
        this.Invalidate();
      }
      if (m_hover_entry != null)
      {
        m_hover_entry = null;
        this.Invalidate();
      }
    }
    private void SwarmPanel_MouseMove(object sender, MouseEventArgs e)
    {
      // Compares screen positions, matching TimerTick, so every real cursor move restarts the
      // delay and hides the current tooltip.
      if (Cursor.Position != m_cursor_at_timer_start)
      {
        m_timer.Stop();
        if (SwarmTooltip.IsOwner(this))
          SwarmTooltip.Clear();
        m_cursor_at_timer_start = Cursor.Position;
        m_timer.Start();
      }

      if (m_buttons != null)
      {
        // Resets all hover flags first so only the button hit in this pass ends up highlighted.
        foreach (SwarmPanelButton b in m_buttons)
          b.is_hover = false;
        foreach (SwarmPanelButton b in m_buttons)
        {
          // Buttons take priority over entries, and the first matching button in list order wins.
          if (b.m_rec.Contains(e.Location))
          {
            m_hover_entry = null;
            b.is_hover = true;
            // Skips the repaint when the same button is still hovered.
            if (m_hover_button == b)
              return;
            m_hover_button = b;
            this.Invalidate();
            return;
          }
        }
      }
      if (m_hover_button != null)
      {
        m_hover_button.is_hover = false;
        m_hover_button = null;
        this.Invalidate();
      }

      if (m_swarm != null && m_swarm.m_entries != null)
      {
        Rectangle rec;
        foreach (var se in m_swarm.m_entries)
        {
          rec = se.m_gui.rec;
          // Entry hit areas are m_gui.rec grown by 3 px on each side. The first entry in list
          // order wins.
          rec.Inflate(3, 3);
          if (rec.Contains(e.Location))
          {
            if (se == m_hover_entry)
              return;
            m_hover_entry = se;
            this.Invalidate();
            return;
          }
        }

        if (m_hover_entry != null)
        {
          m_hover_entry = null;
          this.Invalidate();
        }
      }
    }
    /// <summary>
    /// Clicks always dismiss this panel's tooltip. Only a left click on a hovered button runs its
    /// action; clicks on entries do nothing here.
    /// </summary>
    private void SwarmPanel_MouseDown(object sender, MouseEventArgs e)
    {
      if (SwarmTooltip.IsOwner(this))
        SwarmTooltip.Clear();

      if (e.Button == MouseButtons.Left)
      {
        if (m_hover_button != null)
          m_hover_button.PerformAction();
      }
    }
    /// <summary>
    /// A resize changes Center and Radius, so positions, the mapping and the grid are all
    /// recomputed.
    /// </summary>
    private void SwarmPanel_SizeChanged(object sender, EventArgs e)
    {
      ApplySorting();
    }
    /// <summary>
    /// Layers are drawn back to front, so the buttons end up on top.
    /// </summary>
    private void SwarmPanel_Paint(object sender, PaintEventArgs e)
    {
      SwarmPanel_PaintBackground(e);
      SwarmPanel_PaintProjects(e);
      SwarmPanel_PaintActiveObjectDetails(e);
      SwarmPanel_PaintButtons(e);
    }
    private void SwarmPanel_PaintBackground(PaintEventArgs e)
    {
      e.Graphics.Clear(this.BackColor);
      e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
      e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
      e.Graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.NearestNeighbor;

      if (m_grid != null)
      {
        Pen pen = new Pen(Color.FromArgb(35, Color.White));
        foreach (GraphicsPath path in m_grid)
          e.Graphics.DrawPath(pen, path);
      }

      var center = Center;
      var rad = Radius;

      // Draws the 9×9 origin image centred on the disc centre.
      e.Graphics.DrawImage(TheSwarm.Properties.Resources.OriginAnchor, (int)(Math.Floor(center.X) - 4.0), (int)(Math.Floor(center.Y) - 4.0), 9, 9);
      var rc_pen = new Pen(Color.FromArgb(60, Color.White));
      e.Graphics.DrawEllipse(rc_pen, center.X - rad, center.Y - rad, 2.0f * rad, 2.0f * rad);
      rc_pen.Dispose();
    }
    private void SwarmPanel_PaintProjects(PaintEventArgs e)
    {
      if (m_swarm != null && m_swarm.m_entries != null)
      {

        // The hover ring is drawn before the dots or icons so it appears as a halo behind the
        // hovered entry.
        if (m_hover_entry != null)
        {
          foreach (var entry in m_swarm.m_entries)
          {
            if (entry == m_hover_entry)
            {
              var pen = new Pen(Color.FromArgb(150, Color.White), 6.0f);
              var rec = entry.m_gui.rec;
              rec.Inflate(3, 3);
              e.Graphics.DrawEllipse(pen, rec);
              pen.Dispose();
              break;
            }
          }
        }

        if (m_drawmode == DisplayMode.Dot)
        {
          e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit;
          var font = new Font(this.Font, FontStyle.Bold);
          var format = new StringFormat();
          format.Alignment = StringAlignment.Center;
          format.LineAlignment = StringAlignment.Center;

          foreach (var entry in m_swarm.m_entries)
          {
            string name;
            // Builds a two-letter label, for example "swarm" becomes "Sw". An empty name shows
            // "#".
            if (entry.m_project.Name.Length == 0)
              name = "#";
            else if (entry.m_project.Name.Length == 1)
              name = String.Format("{0}", Char.ToUpperInvariant(entry.m_project.Name[0]));
            else
              name = String.Format("{0}{1}", Char.ToUpperInvariant(entry.m_project.Name[0]), Char.ToLowerInvariant(entry.m_project.Name[1]));
            var brush = new SolidBrush(Color.FromArgb(180, entry.m_project.Color));
            // Outline and label colour are 60% of each channel, for example (200,100,50) becomes
            // (120,60,30).
            var pen = new Pen(Color.FromArgb(Convert.ToInt32(0.6 * entry.m_project.m_color.R), Convert.ToInt32(0.6 * entry.m_project.m_color.G), Convert.ToInt32(0.6 * entry.m_project.m_color.B)));
            var rec_brush = new SolidBrush(pen.Color);
            // Dots are drawn as 24 px circles centred on the mapped point, while hit-testing uses
            // m_gui.rec.
            var rec = new Rectangle((int)entry.m_gui.map.X - 12, (int)entry.m_gui.map.Y - 12, 24, 24);

            e.Graphics.FillEllipse(brush, rec);
            e.Graphics.DrawEllipse(pen, rec);
            e.Graphics.DrawString(name, font, rec_brush, rec, format);

            brush.Dispose();
            pen.Dispose();
            rec_brush.Dispose();
          }

          format.Dispose();
          font.Dispose();
        }
        if (m_drawmode == DisplayMode.Icon)
        {
          foreach (var entry in m_swarm.m_entries)
          {
            // Icons fill each entry's mapped rectangle.
            e.Graphics.DrawImage(entry.Project.m_icon, entry.m_gui.rec);
          }
        }
      }
    }
    private void SwarmPanel_PaintActiveObjectDetails(PaintEventArgs e)
    {
    }
    private void SwarmPanel_PaintButtons(PaintEventArgs e)
    {
      if (m_buttons != null)
      {
        // Layout runs on every paint so the buttons follow the client size. MouseMove hit-tests
        // against the rectangles from the most recent paint.
        LayoutButtons();
        foreach (var b in m_buttons)
          b.DrawButton(e.Graphics);
      }
    }
    #endregion

  }
}
