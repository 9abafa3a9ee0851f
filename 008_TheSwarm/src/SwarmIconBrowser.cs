/*
 * Lets the user pick a PNG as an icon, either through a file dialog or by dropping a single .png
 * file on the preview panel. Both paths go through AttemptLoadImageFile, which stores the bitmap
 * and its path, shows it as the panel background and raises IconChanged. Load exceptions are
 * caught by the two callers and drawn as text in place of the preview. Setting Icon directly
 * bypasses the file path and the event.
 */
using System;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.CompilerServices;
using System.ComponentModel;

namespace TheSwarm
{
  public class SwarmIconBrowser : System.Windows.Forms.UserControl
  {
    private EventHandler m_icon_changed;
    private string m_icon_path;
    private System.Drawing.Bitmap m_icon;
    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.Button btnBrowse;
    private System.Windows.Forms.Label lblLibrary;
    private System.Windows.Forms.Panel pnlIcon;
    private System.Windows.Forms.ToolTip tooltip;

    public SwarmIconBrowser()
    {
      this.InitializeComponent();
    }

    #region Event handlers and such

    /// <summary>
    /// This is triggered every time an icon image is loaded
    /// </summary>
    public event EventHandler IconChanged
    {
      // Subscription changes are serialized on the instance lock.
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { this.m_icon_changed += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { this.m_icon_changed -= value; }
    }

    private void OnIconChanged()
    {
      // Raised only from a successful file load, and only when someone has subscribed.
      if (m_icon_changed != null)
      {
        m_icon_changed(this, new EventArgs());
      }
    }

    #endregion

    public string IconPath
    {
      get { return m_icon_path; }
      // Stores the path only; nothing is loaded from it.
      set { m_icon_path = value; }
    }

    public Bitmap Icon
    {
      get { return m_icon; }
      set 
      { 
        // The path is cleared because the bitmap no longer comes from a file, and no IconChanged
        // is raised.
        m_icon_path = null; 
        m_icon = value;
        pnlIcon.BackgroundImage = m_icon;
      }
    }

    private void lblLibrary_MouseEnter(object sender, EventArgs e)
    {
      lblLibrary.Image = TheSwarm.Properties.Resources.IconLibrary;
    }

    private void lblLibrary_MouseLeave(object sender, EventArgs e)
    {
      lblLibrary.Image = TheSwarm.Properties.Resources.IconLibrary_Faint;
    }

    private void lblLibrary_Click(object sender, EventArgs e)
    {
    }

    private void btnBrowse_Click(object sender, EventArgs e)
    {
      System.Windows.Forms.OpenFileDialog open = new System.Windows.Forms.OpenFileDialog();
      open.Title = "Load an icon image";
      open.Filter = "Icon images (*.png)|*.png";
      // Cancel or close leaves the current icon untouched; the dialog is owned by the form that
      // holds this control.
      if (open.ShowDialog(this.FindForm()) != System.Windows.Forms.DialogResult.OK)
        return;
      try
      {
        AttemptLoadImageFile(open.FileName);
      }
      catch (Exception ex)
      {
        ShowLoadError(ex);
      }
    }

    private void pnlIcon_DragEnter(object sender, System.Windows.Forms.DragEventArgs e)
    {
      // Copy is offered only for exactly one file whose extension is .png in any letter case, e.g.
      // "a.PNG"; anything else gets None.
      if (e.Data.GetDataPresent(System.Windows.Forms.DataFormats.FileDrop))
      {
        string[] files = (string[])e.Data.GetData(System.Windows.Forms.DataFormats.FileDrop);
        if (files.Length == 1)
        {
          string ext = System.IO.Path.GetExtension(files[0]);
          if (ext.Equals(".png", StringComparison.OrdinalIgnoreCase))
          {
            e.Effect = System.Windows.Forms.DragDropEffects.Copy;
            return;
          }
        }
      }
      e.Effect = System.Windows.Forms.DragDropEffects.None;
    }

    private void pnlIcon_DragDrop(object sender, System.Windows.Forms.DragEventArgs e)
    {
      if (e.Data.GetDataPresent(System.Windows.Forms.DataFormats.FileDrop))
      {
        try
        {
          string[] files = (string[])e.Data.GetData(System.Windows.Forms.DataFormats.FileDrop);
          // A multi-file drop is ignored without a message.
          if (files.Length == 1)
          {
            AttemptLoadImageFile(files[0]);
          }
        }
        catch (Exception ex)
        {
          ShowLoadError(ex);
        }
      }
    }

    private void ShowLoadError(Exception ex)
    {
      // The error text is rendered into a bitmap the size of the panel and shown as its
      // background; m_icon and m_icon_path keep their previous values, so Icon still reports the
      // last good image.
      Bitmap icon = new Bitmap(pnlIcon.Width, pnlIcon.Height, PixelFormat.Format24bppRgb);
      System.Drawing.Graphics graph = System.Drawing.Graphics.FromImage(icon);
      graph.Clear(pnlIcon.BackColor);
      graph.DrawString(ex.Message, pnlIcon.Font, System.Drawing.Brushes.DarkRed, pnlIcon.ClientRectangle);
      graph.Dispose();
      pnlIcon.BackgroundImage = icon;
    }

    private void AttemptLoadImageFile(string file)
    {
      // A missing file or a non-PNG extension returns silently, with no error shown and no event.
      if (!File.Exists(file))
        return;
      string ext = Path.GetExtension(file);
      if (ext.Equals(".png", StringComparison.OrdinalIgnoreCase))
      {
        Bitmap icon = new Bitmap(file);
        // Fields are set before OnIconChanged so handlers see the new Icon and IconPath.
        m_icon = icon;
        m_icon_path = file;
        pnlIcon.BackgroundImage = m_icon;
        OnIconChanged();
      }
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
      this.components = new System.ComponentModel.Container();
      this.btnBrowse = new System.Windows.Forms.Button();
      this.pnlIcon = new System.Windows.Forms.Panel();
      this.tooltip = new System.Windows.Forms.ToolTip(this.components);
      this.lblLibrary = new System.Windows.Forms.Label();
      this.SuspendLayout();
      // 
      // btnBrowse
      // 
      this.btnBrowse.Dock = System.Windows.Forms.DockStyle.Right;
      this.btnBrowse.Location = new System.Drawing.Point(191, 0);
      this.btnBrowse.Margin = new System.Windows.Forms.Padding(0);
      this.btnBrowse.Name = "btnBrowse";
      this.btnBrowse.Size = new System.Drawing.Size(16, 24);
      this.btnBrowse.TabIndex = 1;
      this.btnBrowse.Text = "…";
      this.tooltip.SetToolTip(this.btnBrowse, "Load an existing image");
      this.btnBrowse.UseVisualStyleBackColor = true;
      this.btnBrowse.Click += new System.EventHandler(this.btnBrowse_Click);
      // 
      // pnlIcon
      // 
      this.pnlIcon.AllowDrop = true;
      this.pnlIcon.BackColor = System.Drawing.Color.White;
      this.pnlIcon.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
      this.pnlIcon.Dock = System.Windows.Forms.DockStyle.Fill;
      this.pnlIcon.Location = new System.Drawing.Point(0, 0);
      this.pnlIcon.Margin = new System.Windows.Forms.Padding(0);
      this.pnlIcon.Name = "pnlIcon";
      this.pnlIcon.Size = new System.Drawing.Size(165, 24);
      this.pnlIcon.TabIndex = 3;
      this.tooltip.SetToolTip(this.pnlIcon, "Drop a png file onto this field to load the image");
      this.pnlIcon.DragDrop += new System.Windows.Forms.DragEventHandler(this.pnlIcon_DragDrop);
      this.pnlIcon.DragEnter += new System.Windows.Forms.DragEventHandler(this.pnlIcon_DragEnter);
      // 
      // lblLibrary
      // 
      this.lblLibrary.BackColor = System.Drawing.Color.White;
      this.lblLibrary.Cursor = System.Windows.Forms.Cursors.Hand;
      this.lblLibrary.Dock = System.Windows.Forms.DockStyle.Right;
      this.lblLibrary.Image = global::TheSwarm.Properties.Resources.IconLibrary_Faint;
      this.lblLibrary.Location = new System.Drawing.Point(165, 0);
      this.lblLibrary.Margin = new System.Windows.Forms.Padding(0, 0, 3, 0);
      this.lblLibrary.Name = "lblLibrary";
      this.lblLibrary.Size = new System.Drawing.Size(26, 24);
      this.lblLibrary.TabIndex = 2;
      this.tooltip.SetToolTip(this.lblLibrary, "Browse the image library");
      this.lblLibrary.MouseLeave += new System.EventHandler(this.lblLibrary_MouseLeave);
      this.lblLibrary.Click += new System.EventHandler(this.lblLibrary_Click);
      this.lblLibrary.MouseEnter += new System.EventHandler(this.lblLibrary_MouseEnter);
      // 
      // SwarmIconBrowser
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
      this.Controls.Add(this.pnlIcon);
      this.Controls.Add(this.lblLibrary);
      this.Controls.Add(this.btnBrowse);
      this.Name = "SwarmIconBrowser";
      this.Size = new System.Drawing.Size(207, 24);
      this.ResumeLayout(false);
    }
    #endregion
  }
}
