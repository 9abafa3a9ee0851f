/*
 * A WinForms dialog for editing an image gallery: remote links typed one a line, local bitmaps in
 * a list, a cycle delay and three option boxes. The caller fills it through the Set methods and
 * properties, shows it, and after OK reads back through the Get methods and properties. The
 * bitmaps and the names in the list box are kept as two parallel lists, so index i in one always
 * matches index i in the other.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace CurveComponents
{
  /// <summary>
  /// Editor of an image gallery: the links of remote images (one a line), the local images, the
  /// delay between images in seconds, and whether the order is shuffled and which sources are used.
  /// </summary>
  public class ImageGalleryEditor : Form
  {
    /// <summary>
    /// Links are edited as free text; GetUrls cleans them only when they are read back.
    /// </summary>
    private readonly TextBox m_urls = new TextBox { Multiline = true, ScrollBars = ScrollBars.Vertical, WordWrap = false, Dock = DockStyle.Fill };
    private readonly ListBox m_images = new ListBox { Dock = DockStyle.Fill };
    /// <summary>
    /// Kept in step with m_images: every add and remove touches both lists at the same index.
    /// </summary>
    private readonly List<Bitmap> m_bitmaps = new List<Bitmap>();
    /// <summary>
    /// The delay runs from 1 to 3600 seconds and starts at 30.
    /// </summary>
    private readonly NumericUpDown m_delay = new NumericUpDown { Minimum = 1, Maximum = 3600, Value = 30 };
    private readonly CheckBox m_randomize = new CheckBox { Text = "Random order", AutoSize = true };
    private readonly CheckBox m_local = new CheckBox { Text = "Local images", AutoSize = true };
    private readonly CheckBox m_remote = new CheckBox { Text = "Remote images", AutoSize = true };

    public ImageGalleryEditor()
    {
      Text = "Image Gallery";
      Size = new Size(480, 420);
      FormBorderStyle = FormBorderStyle.SizableToolWindow;
      // With a manual start position the form opens at its Location rather than centred on its
      // owner.
      StartPosition = FormStartPosition.Manual;

      var add = new Button { Text = "Add images..." };
      add.Click += (s, e) =>
      {
        using (var dlg = new OpenFileDialog { Multiselect = true, Filter = "Images|*.png;*.jpg;*.jpeg;*.bmp;*.gif" })
        {
          if (dlg.ShowDialog(this) != DialogResult.OK) return;
          // Each picked file becomes its own bitmap, named in the list by its file name.
          foreach (var file in dlg.FileNames) AddImage(new Bitmap(file), System.IO.Path.GetFileName(file));
        }
      };
      var remove = new Button { Text = "Remove image" };
      remove.Click += (s, e) =>
      {
        int i = m_images.SelectedIndex;
        // Nothing happens when no row is selected; otherwise the same index leaves both lists.
        if (i < 0) return;
        m_bitmaps.RemoveAt(i);
        m_images.Items.RemoveAt(i);
      };

      // Setting DialogResult on the buttons closes the form when it is shown modally, and Enter
      // and Esc press them.
      var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
      var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
      AcceptButton = ok;
      CancelButton = cancel;

      var options = new FlowLayoutPanel { Dock = DockStyle.Bottom, AutoSize = true };
      options.Controls.AddRange(new Control[] { add, remove, new Label { Text = "Delay (s)", AutoSize = true }, m_delay, m_randomize, m_local, m_remote, ok, cancel });

      var split = new SplitContainer { Dock = DockStyle.Fill, Orientation = Orientation.Horizontal };
      split.Panel1.Controls.Add(m_urls);
      split.Panel2.Controls.Add(m_images);

      Controls.Add(split);
      // The options strip is added after the split, so it takes the bottom edge first and the
      // filled split gets the space that is left.
      Controls.Add(options);
    }

    private void AddImage(Bitmap image, string name)
    {
      m_bitmaps.Add(image);
      // Images without a name are listed by size, for example a 640 by 480 bitmap shows as "640 x
      // 480".
      m_images.Items.Add(name ?? string.Format("{0} x {1}", image.Width, image.Height));
    }

    public void SetUrls(string[] urls)
    {
      m_urls.Lines = urls ?? new string[0];
    }

    public string[] GetUrls()
    {
      // Lines are trimmed and blank ones dropped, so "  a \n\n b" gives two links, "a" and "b".
      return m_urls.Lines.Select(l => l.Trim()).Where(l => l.Length > 0).ToArray();
    }

    public void SetImages(Bitmap[] images)
    {
      m_bitmaps.Clear();
      m_images.Items.Clear();
      // A null array clears the gallery, and null entries are skipped so the two lists stay in
      // step.
      foreach (var image in images ?? new Bitmap[0])
        if (image != null) AddImage(image, null);
    }

    public Bitmap[] GetImages()
    {
      // A new array is returned, but it holds the same bitmap objects the editor keeps.
      return m_bitmaps.ToArray();
    }

    public int CycleDelay
    {
      get { return (int)m_delay.Value; }
      // Out-of-range values are clamped instead of making the control throw: 0 becomes 1 and 5000
      // becomes 3600.
      set { m_delay.Value = Math.Max(m_delay.Minimum, Math.Min(m_delay.Maximum, value)); }
    }

    public bool RandomizeOrder
    {
      get { return m_randomize.Checked; }
      set { m_randomize.Checked = value; }
    }

    public bool UseLocalImages
    {
      get { return m_local.Checked; }
      set { m_local.Checked = value; }
    }

    public bool UseRemoteImages
    {
      get { return m_remote.Checked; }
      set { m_remote.Checked = value; }
    }
  }
}
