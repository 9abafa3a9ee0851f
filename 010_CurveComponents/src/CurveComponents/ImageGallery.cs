/*
 * Shows a slideshow of bitmaps on the Grasshopper canvas, taken from images stored in the object
 * and from URLs that are downloaded when needed. A one-shot Windows Forms timer calls NextImage,
 * which picks a local or remote source and starts a background thread. That thread loads the next
 * bitmap and marshals AssignImage onto the editor's UI thread, where a clone is stored, the timer
 * is re-armed and the canvas is redrawn. The index lists fix the visiting order and are rebuilt
 * whenever their sizes no longer match the source lists. The settings dialog and Read replace the
 * sources and settings, and the timer stays stopped while the dialog is open.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper;

namespace CurveComponents
{
  public class ImageGallery : GH_DocumentObject
  {
    public ImageGallery()
      : base("Image Gallery", "Gallery", "Display a sequence of images", "Params", "Util")
    {
    }

    public override void CreateAttributes()
    {
      // The attributes constructor starts the timer and shows the first image, so cycling begins
      // as soon as attributes are created.
      m_attributes = new ImageGalleryAttributes(this);
    }

    public override Guid ComponentGuid
    {
      get { return new Guid("{54AB3F01-A769-4742-A7BF-CEC48A1ACB6F}"); }
    }

    public override GH_Exposure Exposure
    {
      get { return GH_Exposure.quarternary | GH_Exposure.obscure; }
    }

    protected override System.Drawing.Bitmap Icon
    {
      get { return Properties.Resources.Custom_24x24_ImageGallery; }
    }

    /// <summary>
    /// The displayed image is a clone owned by this object and is disposed whenever it is replaced.
    /// </summary>
    private Bitmap m_image = null;


    /// <summary>
    /// Before any image has been assigned, the first stored local image is returned instead of
    /// null.
    /// </summary>
    public Bitmap Image
    {
      get
      {
        Bitmap rc = m_image;
        if (rc == null && m_img.Count > 0)
          rc = m_img[0];
        return rc;
      }
    }

    /// <summary>
    /// Seconds between images; the setter and Read both keep it at 1 or more.
    /// </summary>
    private int m_delay = 30;
    private bool m_randomize = false;
    /// <summary>
    /// Behaves as a one-shot timer: TimerTick stops it and AssignImage starts a new one, so a slow
    /// download never lets ticks pile up.
    /// </summary>
    private System.Windows.Forms.Timer m_timer = null;

    public void StopTimer()
    {
      if (m_timer != null)
      {
        m_timer.Stop();
        m_timer.Tick -= new EventHandler(TimerTick);
        m_timer.Dispose();
        m_timer = null;
      }
    }
    public void StartTimer()
    {
      // No timer is started while the settings dialog is open, and this also covers AssignImage
      // calls that arrive during the dialog.
      StopTimer();
      if (m_editor != null)
        return;

      m_timer = new System.Windows.Forms.Timer();
      // Converts seconds to milliseconds, e.g. the default 30 gives 30000.
      m_timer.Interval = CycleDelay * 1000;
      m_timer.Tick += new EventHandler(TimerTick);
      m_timer.Start();
    }
    private void TimerTick(object sender, EventArgs e)
    {
      StopTimer();

      var doc = OnPingDocument();
      // An object that is no longer in a document stops cycling here, because no new timer is
      // armed.
      if (doc == null)
        return;

      NextImage();
    }

    private bool m_useLocalImages = true;
    private bool m_useRemoteImages = true;

    public bool UseLocalImages
    {
      get { return m_useLocalImages; }
      set { m_useLocalImages = value; }
    }
    public bool UseRemoteImages
    {
      get { return m_useRemoteImages; }
      set { m_useRemoteImages = value; }
    }

    public int CycleDelay
    {
      get { return m_delay; }
      // Values below 1 are raised to 1, so 0 or -5 both give a one-second cycle.
      set { m_delay = Math.Max(value, 1); }
    }
    public bool Randomize
    {
      get { return m_randomize; }
      set { m_randomize = value; }
    }

    /// <summary>
    /// Stops cycling and disposes the displayed image and every stored local image, leaving null
    /// entries in the list; Read clears that list right afterwards.
    /// </summary>
    internal void DisposeAllResources()
    {
      StopTimer();

      if (m_image != null)
      {
        m_image.Dispose();
        m_image = null;
      }

      for (int i = 0; i < m_img.Count; i++)
      {
        m_img[i].Dispose();
        m_img[i] = null;
      }
      
    }

    /// <summary>
    /// Positions into m_urlIndex and m_imgIndex, advanced before each use.
    /// </summary>
    private int m_idxUrl = -1;
    private int m_idxImg = -1;
    /// <summary>
    /// Visiting orders: each holds every index of its source list once, shuffled when Randomize is
    /// set.
    /// </summary>
    private List<int> m_urlIndex = new List<int>();
    private List<int> m_imgIndex = new List<int>();
    private List<string> m_url = new List<string>();
    private List<Bitmap> m_img = new List<Bitmap>();

    internal void CreateIndexLists()
    {
      Random rnd = new Random();

      int[] urlTable = new int[m_url.Count];
      int[] urlKeys = new int[m_url.Count];
      for (int i = 0; i < m_url.Count; i++)
      {
        urlTable[i] = i;
        urlKeys[i] = rnd.Next();
      }

      int[] imgTable = new int[m_img.Count];
      int[] imgKeys = new int[m_img.Count];
      for (int i = 0; i < m_img.Count; i++)
      {
        imgTable[i] = i;
        imgKeys[i] = rnd.Next();
      }

      // Shuffles by sorting the indices by their random keys, e.g. keys 7, 2, 9 reorder indices 0,
      // 1, 2 into 1, 0, 2; without Randomize the order stays 0, 1, 2.
      if (Randomize == true)
      {
        Array.Sort(urlKeys, urlTable);
        Array.Sort(imgKeys, imgTable);
      }

      m_urlIndex = new List<int>(urlTable);
      m_imgIndex = new List<int>(imgTable);

      // Resetting the positions keeps them inside the rebuilt lists.
      m_idxImg = 0;
      m_idxUrl = 0;

    }

    internal delegate void ImageUpdate(Bitmap image);

    private void AssignImage(Bitmap image)
    {
      // The timer is re-armed before the null and document checks, so the cycle continues even
      // when no image gets assigned.
      StartTimer();

      if (image == null)
        return;

      if (m_image != null)
      {
        m_image.Dispose();
        m_image = null;
      }

      GH_Document doc = OnPingDocument();
      if (doc == null)
        return;

      // A clone is stored so that disposing m_image later never affects the bitmap passed in,
      // which may be an entry of m_img.
      m_image = (Bitmap)image.Clone();

      // Expiring the layout resizes the attributes to the new image before the canvas redraws.
      Attributes.ExpireLayout();
      Instances.InvalidateCanvas();
    }

    public void NextImage()
    {
      Thread thread = null;

      // Source lists replaced by Read leave the index lists at the wrong length; rebuilding them
      // here keeps the lookups in range.
      if (m_imgIndex.Count != m_img.Count || m_urlIndex.Count != m_url.Count)
        CreateIndexLists();

      if (UseLocalImages == false && UseRemoteImages == false)
        return;

      if (UseLocalImages == true && UseRemoteImages == false)
      {
        if (m_img.Count == 0)
          return;

        thread = new Thread(new ThreadStart(NextLocalImage));
      }
      else if (UseLocalImages == false && UseRemoteImages == true)
      {
        if (m_url.Count == 0)
          return;

        thread = new Thread(new ThreadStart(NextRemoteImage));
      }
      else
      {
        // With both sources enabled, an empty source is skipped; when both are non-empty the
        // source is chosen 50/50; when both are empty no thread starts.
        if (m_url.Count == 0 && m_img.Count > 0)
        {
          thread = new Thread(new ThreadStart(NextLocalImage));
        }
        else if (m_url.Count > 0 && m_img.Count == 0)
        {
          thread = new Thread(new ThreadStart(NextRemoteImage));
        }
        else
        {
          Random rnd = new Random();
          if (rnd.NextDouble() < 0.5)
            thread = new Thread(new ThreadStart(NextLocalImage));
          else
            thread = new Thread(new ThreadStart(NextRemoteImage));
        }

      }

      if (thread == null)
        return;

      // Loading runs off the UI thread so that downloads do not block the canvas.
      thread.Priority = ThreadPriority.BelowNormal;
      thread.Start();
    }

    private void NextLocalImage()
    {
      if (m_img.Count == 0)
        return;

      // Increments, then wraps: with 3 images the position runs 1, 2, 0, 1 and so on.
      m_idxImg++;
      if (m_idxImg < 0)
        m_idxImg = 0;

      if (m_idxImg >= m_imgIndex.Count)
        m_idxImg = 0;

      Bitmap image = m_img[m_imgIndex[m_idxImg]];
      if (image == null)
        return;

      // Invoke runs AssignImage on the editor's UI thread and blocks this thread until it returns;
      // without an editor nothing is shown and the timer is not re-armed.
      Form form = Instances.DocumentEditor;
      if (form != null)
      {
        ImageUpdate update = new ImageUpdate(AssignImage);
        form.Invoke(update, new object[] { image });
      }
            
    }

    private void NextRemoteImage()
    {
      if (m_url.Count == 0)
        return;

      m_idxUrl++;
      if (m_idxUrl < 0)
        m_idxUrl = 0;

      if (m_idxUrl >= m_urlIndex.Count)
        m_idxUrl = 0;

      Bitmap image = null;
      try
      {
        Uri url = new Uri(m_url[m_urlIndex[m_idxUrl]]);
        System.Net.WebClient client = new System.Net.WebClient();
        byte[] data = client.DownloadData(url);

        System.IO.Stream stream = new System.IO.MemoryStream(data);

        Bitmap loaded = new Bitmap(stream);
        // Copying into a new Bitmap detaches the pixels from the stream, so the stream and the
        // loaded bitmap can be released.
        image = new Bitmap(loaded);
        loaded.Dispose();
        stream.Close();
      }
      catch (Exception exc)
      {
        // A malformed link, a failed download or a failed decode is shown as a picture of the error
        // message instead of being dropped.
        image = ErrorBitmap(exc.Message);
      }
      

      if (image != null)
      {
        Form form = Instances.DocumentEditor;
        if (form != null)
        {
          ImageUpdate update = new ImageUpdate(AssignImage);
          form.Invoke(update, new object[] { image });
        }
      }
    }

    /// <summary>
    /// Draws the message centred in dark red on the control colour, with a 10 pixel margin on every
    /// side and a drop shadow; overlong text is cut off with an ellipsis.
    /// </summary>
    static System.Drawing.Bitmap ErrorBitmap(string error)
    {
      Size sz = Size.Ceiling(Grasshopper.Kernel.GH_FontServer.MeasureString(error, Control.DefaultFont));
      Rectangle bnd = new Rectangle(0, 0, sz.Width + 20, sz.Height + 20);

      System.Drawing.StringFormat format = new System.Drawing.StringFormat();
      format.Alignment = StringAlignment.Center;
      format.LineAlignment = StringAlignment.Center;
      format.Trimming = StringTrimming.EllipsisCharacter;

      System.Drawing.Bitmap image = new Bitmap(bnd.Width, bnd.Height, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
      System.Drawing.Graphics graphics = System.Drawing.Graphics.FromImage(image);
      graphics.Clear(System.Drawing.SystemColors.Control);

      graphics.DrawString(error, System.Windows.Forms.Control.DefaultFont, System.Drawing.Brushes.DarkRed, bnd, format);
      GH_GraphicsUtil.ShadowRectangle(graphics, bnd, 5, 50);

      format.Dispose();

      return image;
    }

    /// <summary>
    /// Non-null only while the settings dialog is open; StartTimer checks it.
    /// </summary>
    private ImageGalleryEditor m_editor = null;

    public void ShowEditor()
    {
      // A second double-click while the dialog is open does nothing.
      if (m_editor != null)
      {
        if (m_editor.IsDisposed == false)
          return;
      }

      StopTimer();
      m_editor = new ImageGalleryEditor();

      m_editor.SetUrls(m_url.ToArray());
      m_editor.SetImages(m_img.ToArray());

      m_editor.CycleDelay = CycleDelay;
      m_editor.RandomizeOrder = Randomize;
      m_editor.UseLocalImages = UseLocalImages;
      m_editor.UseRemoteImages = UseRemoteImages;

      GH_WindowsFormUtil.CenterFormOnCursor(m_editor, true);
      if (m_editor.ShowDialog(Instances.DocumentEditor) == System.Windows.Forms.DialogResult.OK)
      {
        // The undo record is taken before the lists change, so it captures the previous state.
        RecordUndoEvent("Image Gallery change");

        m_url.Clear();
        m_url.AddRange(m_editor.GetUrls());

        m_img.Clear();
        m_img.AddRange(m_editor.GetImages());
      
        CycleDelay = m_editor.CycleDelay;
        Randomize = m_editor.RandomizeOrder;
        UseLocalImages = m_editor.UseLocalImages;
        UseRemoteImages = m_editor.UseRemoteImages;

        // New sources need new visiting orders, and both positions restart.
        CreateIndexLists();
      }
      m_editor.Hide();

      m_editor.Dispose();
      m_editor = null;

      // Cycling resumes and a new image is requested whether the dialog was accepted or cancelled.
      StartTimer();
      NextImage();

    }

    public override bool Write(GH_IO.Serialization.GH_IWriter writer)
    {
      // Each count is written before its indexed entries so that Read knows how many to fetch.
      writer.SetInt32("CycleDelay", m_delay);
      writer.SetBoolean("Randomize", m_randomize);

      writer.SetBoolean("UseLocalImages", m_useLocalImages);
      writer.SetBoolean("UseRemoteImages", m_useRemoteImages);

      writer.SetInt32("RemoteCount", m_url.Count);
      for (int i = 0; i < m_url.Count; i++)
        writer.SetString("RemoteUrl", i, m_url[i]);

      writer.SetInt32("LocalCount", m_img.Count);
      for (int i = 0; i < m_img.Count; i++)
        writer.SetDrawingBitmap("LocalImage", i, m_img[i]);

      return base.Write(writer);
    }

    public override bool Read(GH_IO.Serialization.GH_IReader reader)
    {
      // Old bitmaps and the timer are released before the lists are replaced.
      DisposeAllResources();

      // Defaults are set first so that keys missing from the file leave these values in place.
      m_delay = 30; 
      m_randomize = false;
      m_useLocalImages = true;
      m_useRemoteImages = true;

      reader.TryGetInt32("CycleDelay", ref m_delay);
      reader.TryGetBoolean("Randomize", ref m_randomize);
      reader.TryGetBoolean("UseLocalImages", ref m_useLocalImages);
      reader.TryGetBoolean("UseRemoteImages", ref m_useRemoteImages);

      m_delay = Math.Max(m_delay, 1);

      m_url.Clear();
      m_img.Clear();

      // Emptied index lists no longer match non-empty sources, so the next NextImage rebuilds
      // them.
      m_urlIndex.Clear();
      m_imgIndex.Clear();

      int count = reader.GetInt32("RemoteCount");
      for (int i = 0; i < count; i++)
        m_url.Add(reader.GetString("RemoteUrl", i));

      count = reader.GetInt32("LocalCount");
      for (int i = 0; i < count; i++)
        m_img.Add(reader.GetDrawingBitmap("LocalImage", i));

      return base.Read(reader);
    }

  }
}
