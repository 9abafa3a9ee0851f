/*
 * Hosts a single swarm panel in a window and owns the SwarmRecord it shows: the constructor loads
 * the record from the disk cache, Load has the panel remap and repaint, and FormClosing writes the
 * record back.
 */
using TheSwarm.Properties;

namespace TheSwarm
{
  #region Form host
  public class SwarmBrowser : System.Windows.Forms.Form
  {
    internal SwarmRecord m_cache;
    private System.ComponentModel.IContainer components;

    private SwarmPanel pnlSwarm;

    public SwarmBrowser()
    {
      // Must come first, since pnlSwarm only exists after InitializeComponent runs.
      InitializeComponent();
      m_cache = new SwarmRecord();
      // On a failed load the record stays empty; stamping the current time makes Age count from
      // this moment instead of reporting TimeSpan.MinValue.
      if (!m_cache.LoadFromCache())
        m_cache.m_time = System.DateTime.Now;
      pnlSwarm.SwarmRecord = m_cache;
    }

    private void SwarmBrowser_Load(object sender, System.EventArgs e)
    {
      pnlSwarm.RemapEntries();
      pnlSwarm.Invalidate();
    }

    private void SwarmBrowser_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
    {
      // The boolean result is ignored; a failure only reaches the console.
      m_cache.SaveToCache();
    }

    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    #region Component Designer generated code
    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      this.pnlSwarm = new TheSwarm.SwarmPanel();
      this.SuspendLayout();
      // 
      // pnlSwarm
      // 
      this.pnlSwarm.BackColor = System.Drawing.Color.Silver;
      this.pnlSwarm.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
      this.pnlSwarm.Dock = System.Windows.Forms.DockStyle.Fill;
      this.pnlSwarm.Location = new System.Drawing.Point(3, 3);
      this.pnlSwarm.Name = "pnlSwarm";
      this.pnlSwarm.Size = new System.Drawing.Size(636, 467);
      this.pnlSwarm.SwarmRecord = null;
      this.pnlSwarm.TabIndex = 1;
      // 
      // SwarmBrowser
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.ClientSize = new System.Drawing.Size(642, 473);
      this.Controls.Add(this.pnlSwarm);
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.MinimumSize = new System.Drawing.Size(250, 250);
      this.Name = "SwarmBrowser";
      this.Padding = new System.Windows.Forms.Padding(3);
      this.ShowIcon = false;
      this.ShowInTaskbar = false;
      this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
      this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
      this.Text = "The Swarm";
      this.Load += new System.EventHandler(this.SwarmBrowser_Load);
      this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.SwarmBrowser_FormClosing);
      this.ResumeLayout(false);
    }
    #endregion
  }
  #endregion

  #region Controls
  // Double-buffered panel
  internal class DBPanel : System.Windows.Forms.Panel
  {
    public DBPanel()
      : base()
    {
      // These three styles give buffered painting that redraws the whole panel on every resize.
      this.SetStyle(System.Windows.Forms.ControlStyles.OptimizedDoubleBuffer, true);
      this.SetStyle(System.Windows.Forms.ControlStyles.ResizeRedraw, true);
      this.SetStyle(System.Windows.Forms.ControlStyles.AllPaintingInWmPaint, true);
    }
  }
  #endregion
}
