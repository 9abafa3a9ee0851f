/*
 * Shows a picture downloaded from a shuffled list of URLs kept in a resource string, and swaps it
 * every 30 seconds or on double-click. The attributes class draws a capsule sized from the current
 * image, while the owner keeps the image, timer and URL cursor. A timer tick starts a background
 * thread that calls NewImage, which picks the next URL and starts an asynchronous download. The
 * completion handler builds a bitmap, or an error-message bitmap, and hands it to Invoke_NewImage
 * on the editor thread, which stores it and triggers relayout and redraw. Nothing downloads until
 * the attributes are constructed.
 */
using System;
using System.Windows.Forms;
using System.Net;
using System.Drawing;
using Rhino.Geometry;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Attributes;
using Grasshopper.Kernel.Data;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;

namespace CurveComponents
{
  /// <summary>
  /// Attribute class is used to customize how a component looks and behaves
  /// on the grasshopper canvas.
  /// </summary>
  public class LolCatAttributes : GH_Attributes<LolCat>
  {
    /// <summary>
    /// Cached capsule, built lazily in PrepareForRender and dropped in ExpireLayout so it always
    /// matches the current Bounds.
    /// </summary>
    GH_Capsule m_box;
    /// <summary>
    /// Constructing the attributes starts the first download and a Windows Forms timer, whose ticks
    /// arrive on the UI thread.
    /// </summary>
    public LolCatAttributes(LolCat owner) : base(owner) 
    {
      owner.NewImage();
      owner.m_timer = new Timer();
      owner.m_timer.Interval = 30 * 1000;
      owner.m_timer.Tick += new EventHandler(owner.TimerTick);
      owner.m_timer.Start();
    }

    /// <summary>
    /// Without grips the object shows no wire connection points.
    /// </summary>
    public override bool HasInputGrip
    {
      get  {return false;}
    }

    public override bool HasOutputGrip
    {
      get { return false; }
    }

    public override void ExpireLayout()
    {
      base.ExpireLayout();
      // Disposing here makes PrepareForRender build a new capsule for the new Bounds.
      if( null != m_box )
      {
        m_box.Dispose();
        m_box = null;
      }
    }

    protected override void Layout()
    {
      // Default box used until an image has arrived.
      Size s = new Size(100, 100);
      if( null != Owner.m_image )
      {
        // Image shown at half size plus a 4-pixel margin per side; a 500x50 notice gives a 258x33
        // box.
        s = new Size(Owner.m_image.Width/2, Owner.m_image.Height/2);
        s.Width += 8;
        s.Height += 8;
      }
      Bounds = new RectangleF(Pivot, s);
    }

    #region mouse handling

    public override GH_ObjectResponse RespondToMouseDoubleClick(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      // Restarting the timer gives the manually chosen image a full 30 seconds before the next
      // swap.
      Owner.m_timer.Stop();
      Owner.m_timer.Start();
      Owner.NewImage();
      return GH_ObjectResponse.Handled;
    }

    #endregion

    protected override void PrepareForRender(GH_Canvas canvas)
    {
      if (null == m_box )
      {
        m_box = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Normal);
      }
    }

    protected override void Render(GH_Canvas canvas, Graphics graphics, GH_CanvasChannel channel)
    {
      if (channel == GH_CanvasChannel.Objects)
      {
        m_box.Render(graphics, Selected, false, true);

        Rectangle rect = GH_Convert.ToRectangle(Bounds);
        // Removes the 4-pixel margin added in Layout, so a 258x33 box draws the image into 250x25.
        rect.Inflate(-4,-4);

        if (null == Owner.m_image)
        {
          graphics.FillRectangle(Brushes.White, rect);
          m_box.RenderEngine.RenderIcon(graphics, Owner.Icon_24x24, 0, 0);
          graphics.DrawRectangle(Pens.Black, rect);
        }
        else
        {
          // The mode is restored afterwards because this Graphics is shared with the rest of the
          // canvas.
          System.Drawing.Drawing2D.InterpolationMode save = graphics.InterpolationMode;
          graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
          graphics.DrawImage(Owner.m_image, rect);
          graphics.DrawRectangle(Pens.Black, rect);
          graphics.InterpolationMode = save;
        }
      }
    }
  }


  public class LolCat : GH_DocumentObject
  {
    public LolCat()
      : base("Random LolCat", "LolCat", "Display a new random LolCat image every 30 seconds", "Params", "Util")
    {
    }

    public override void CreateAttributes()
    {
      base.m_attributes = new LolCatAttributes(this);
    }

    public override Guid ComponentGuid
    {
      get { return new Guid("{BBB4DE00-6316-46f5-BF18-B8B8A61092D7}"); }
    }

    public override GH_Exposure Exposure
    {
      get { return GH_Exposure.quarternary | GH_Exposure.obscure; }
    }

    protected override Bitmap Icon
    {
      get
      {
        return CurveComponents.Properties.Resources.Custom_24x24_LolCats;
      }
    }

    /// <summary>
    /// Used to marshal a finished bitmap onto the editor's UI thread.
    /// </summary>
    internal delegate void ImageUpdate(Bitmap new_image);
    private void Invoke_NewImage(Bitmap new_image)
    {
      // At Medium filtering or stricter, any incoming bitmap, including error images, is replaced
      // by a generated notice.
      if( GH_PruderyFilter.Medium <= Grasshopper.CentralSettings.PruderyLevel )
      {
        new_image = new Bitmap(500, 50);
        Graphics g = Graphics.FromImage(new_image);
        g.Clear(Color.FromArgb(200, 200, 200));
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit;
        g.DrawString("Your Content Filter strength is too strict for LolCat images to be visible",
          GH_FontServer.Standard, Brushes.Black, new Rectangle(0, 0, 500, 50),
          GH_TextRenderingConstants.StringFormat(StringAlignment.Center, StringAlignment.Center));
        g.Dispose();
      }

      m_image = new_image;
      // If the object is no longer in a document, the image is stored but no relayout or redraw is
      // requested.
      if (null == OnPingDocument())
        return;
      Attributes.ExpireLayout();
      Grasshopper.Instances.InvalidateCanvas();
    }

    internal Bitmap m_image = null;
    internal Timer m_timer = null;
    internal void TimerTick(object sender, EventArgs e)
    {
      if (null == OnPingDocument())
        return;
      // Runs NewImage off the UI thread at reduced priority, and as a background thread it won't
      // keep the process alive.
      System.Threading.Thread t = new System.Threading.Thread(NewImage);
      t.Priority = System.Threading.ThreadPriority.BelowNormal;
      t.IsBackground = true;
      t.Start();
    }

    int m_index = -1;
    string[] m_urls = null;
    internal void NewImage()
    {
      if (null == m_urls)
      {
        CreateUrlList();
      }

      if (null == m_urls)
        return;

      // After CreateUrlList sets 0, the first increment gives 1; with three URLs the order is 1,
      // 2, 0, 1 and so on.
      m_index++;
      if (m_index < 0)
        m_index = 0;
      if (m_index >= m_urls.Length)
        m_index = 0;

      Uri uri = new Uri(m_urls[m_index]);
      // A new client per request; its completion event calls DownloadDataCompleted.
      WebClient wc = new WebClient();
      wc.DownloadDataCompleted += new DownloadDataCompletedEventHandler(DownloadDataCompleted);
      wc.DownloadDataAsync(uri);
    }

    void CreateUrlList()
    {
      m_urls = null;
      m_index = -1;
      // Splitting on both CR and LF with empty entries removed yields one entry per line for
      // either line ending.
      string[] urls = CurveComponents.Properties.Resources.lolcatlinks.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
      if (null == urls)
        return;
      if (urls.Length == 0)
        return;
      // Sorting random keys together with the URLs shuffles the list into a random order.
      double[] keys = new double[urls.Length];

      Random random = new Random();
      for (int i = 0; i < urls.Length; i++)
      {
        keys[i] = random.NextDouble();
      }
      Array.Sort(keys, urls);

      m_urls = urls;
      m_index = 0;
    }

    void DownloadDataCompleted(Object sender, DownloadDataCompletedEventArgs e)
    {
      try
      {
        // Without an editor there is nothing to marshal to, so the result is dropped.
        if (Grasshopper.Instances.DocumentEditor != null)
        {
          if (e.Error != null)
          {
            // A failed download becomes an image of the error message, padded by 10 pixels, shown
            // in place of a picture.
            Font f = Control.DefaultFont;
            Size size = Size.Ceiling(GH_FontServer.MeasureString(e.Error.Message, f));
            Rectangle rec = new Rectangle(0, 0, size.Width + 10, size.Height + 10);
            StringFormat sf = new StringFormat();
            sf.Alignment = StringAlignment.Near;
            sf.LineAlignment = StringAlignment.Center;
            Bitmap img = new Bitmap(rec.Width, rec.Height, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
            Graphics g = Graphics.FromImage(img);
            g.Clear(Color.White);
            g.DrawString(e.Error.Message, f, Brushes.DarkRed, rec, sf);
            GH_GraphicsUtil.ShadowRectangle(g, rec, 8, 50);
            sf.Dispose();

            ImageUpdate up = new ImageUpdate(Invoke_NewImage);
            // Invoke runs Invoke_NewImage on the editor's thread and waits for it.
            Grasshopper.Instances.DocumentEditor.Invoke(up, img);
          }
          else
          {
            System.IO.Stream image_data = new System.IO.MemoryStream(e.Result);
            Bitmap loaded = new Bitmap(image_data);
            // Copying the bitmap detaches it from the stream, so the stream can be closed while
            // the image stays usable.
            Bitmap img = new Bitmap(loaded);
            loaded.Dispose();
            image_data.Close();

            ImageUpdate up = new ImageUpdate(Invoke_NewImage);
            Grasshopper.Instances.DocumentEditor.Invoke(up, img);
          }
        }
      }
      catch (Exception ex)
      {
        // Any exception, such as unreadable image data, is logged to the console and the current
        // image is kept.
        System.Console.WriteLine("Exception in Asynch Download: " + ex.Message);
      }
    }

  }
}
