/*
 * Shows an image downloaded from the web as a Grasshopper document object and replaces it with
 * another whenever a new image is requested. NewImage builds a shuffled list from the
 * newline-separated links in a resource on first use, moves to the next entry and starts an
 * asynchronous WebClient download. DownloadDataCompleted turns the bytes, or the error message,
 * into a Bitmap and passes it through the document editor's Invoke to Invoke_NewImage.
 * Invoke_NewImage stores it in m_image and expires the solution. TimerTick is the handler that
 * requests a new image on each tick.
 */
using System;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.GUI;
using System.Drawing;
using Rhino.Geometry;
using System.Net;
using System.IO;
using System.Windows.Forms;

namespace CurveComponents
{
    /// <summary>
    /// Help receive LolCats from the innernet tubes.
    /// </summary>
    public class LolCatComponent : GH_DocumentObject
    {
        internal Bitmap m_image = null;
        internal Timer m_timer = null;
        private string[] m_urls = null;
        /// <summary>
        /// Starts at -1, meaning no entry has been chosen yet; NewImage increments it before
        /// reading the list.
        /// </summary>
        private int m_index = -1;

        public LolCatComponent()
            : base("Random LolCat", "LolCat", "Display a new random LolCat image every 30 seconds", "Params", "Special")
        {
        }

        public override void CreateAttributes()
        {
            // The attributes object receives this instance.
            m_attributes = new LolCatAttributes(this);
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("{BBB4DE00-6316-46f5-BF18-B8B8A61092D7}"); }
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.quinary | GH_Exposure.obscure; }
        }

        protected override Bitmap Internal_Icon_24x24
        {
            get { return CurveComponents.Properties.Resources.Custom_24x24_LolCats; }
        }

        internal void TimerTick(object sender, EventArgs e)
        {
            // Ticks are ignored once the object no longer belongs to a document, so no download is
            // started for it.
            if (OnPingDocument() == null)
                return;
            NewImage();
        }

        internal delegate void ImageUpdate(Bitmap new_image);

        private void Invoke_NewImage(Bitmap new_image)
        {
            m_image = new_image;
            // The new image is kept even when the object is detached, but the solution is expired
            // only while it is in a document.
            if (OnPingDocument() == null)
                return;
            ExpireSolution(true);
        }

        internal void NewImage()
        {
            // The list is built lazily; if the resource gives no lines it stays null and the build
            // is retried on the next call.
            if (m_urls == null)
                CreateUrlList();
            if (m_urls == null)
                return;

            // Wraps around the end of the list: with 3 entries, index 2 becomes 3 and is reset to
            // 0. Because CreateUrlList leaves the index at 0, the first download after a build
            // uses entry 1.
            m_index++;
            if (m_index < 0)
                m_index = 0;
            if (m_index >= m_urls.Length)
                m_index = 0;

            Uri url = new Uri(m_urls[m_index]);
            WebClient client = new WebClient();
            client.DownloadDataCompleted += new DownloadDataCompletedEventHandler(this.DownloadDataCompleted);
            client.DownloadDataAsync(url);
        }

        private void CreateUrlList()
        {
            m_urls = null;
            m_index = -1;

            // Both CR and LF are split characters, and RemoveEmptyEntries drops the empty piece
            // that would appear between them in a CRLF pair.
            String[] lines = CurveComponents.Properties.Resources.lolcatlinks.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
            if (lines == null || lines.Length == 0)
                return;

            Random prng = new Random();
            double[] keys = new double[lines.Length];
            for (int i = 0; i < lines.Length; i++)
                keys[i] = prng.NextDouble();
            // Sorting the random keys reorders the lines in step with them, which shuffles the
            // list.
            Array.Sort<double, string>(keys, lines);

            m_urls = lines;
            m_index = 0;
        }

        private void DownloadDataCompleted(object sender, DownloadDataCompletedEventArgs e)
        {
            // Do not touch any other code here!!!
            // MAKE SURE THIS METHOD IS AS SMALL AS POSSIBLE
            try
            {
                // Without a document editor there is no control to marshal onto, so the result is
                // discarded.
                if (GH_InstanceServer.DocumentEditor == null)
                    return;

                if (null != e.Error)
                {
                    Font font = Control.DefaultFont;
                    Size size = GH_FontServer.MeasureString(e.Error.Message, font);
                    // Adds 10 pixels of padding; a 200 by 14 message gives a 210 by 24 bitmap.
                    Rectangle bounds = new Rectangle(0, 0, size.Width + 10, size.Height + 10);

                    StringFormat format = new StringFormat();
                    format.Alignment = StringAlignment.Near;
                    format.LineAlignment = StringAlignment.Center;
                    Bitmap bmpError = new Bitmap(bounds.Width, bounds.Height, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
                    Graphics g = Graphics.FromImage(bmpError);
                    g.Clear(Color.White);
                    g.DrawString(e.Error.Message, font, Brushes.DarkRed, bounds, format);
                    GH_GraphicsUtil.RectangleShadow(g, bounds, 8, 50);
                    format.Dispose();

                    ImageUpdate d = new ImageUpdate(Invoke_NewImage);
                    // Invoke runs Invoke_NewImage on the editor's thread and waits for it to
                    // finish.
                    GH_InstanceServer.DocumentEditor.Invoke(d, new object[] { bmpError });
                }
                else
                {
                    // Stream is closed right after the Bitmap is copied; the copy holds its own
                    // pixels, so it does not depend on the stream afterwards.
                    Stream stream = new MemoryStream(e.Result);
                    Bitmap recvdBmp;
                    using (Bitmap streamBmp = new Bitmap(stream))
                        recvdBmp = new Bitmap(streamBmp);
                    stream.Close();

                    ImageUpdate d = new ImageUpdate(Invoke_NewImage);
                    GH_InstanceServer.DocumentEditor.Invoke(d, new object[] { recvdBmp });
                }
            }
            // something really bad happened
            catch (Exception except)
            {
                // Failures are only written to the console, and the current image stays as it was.
                Console.WriteLine("Exception in Asynch Download: " + except.Message);
            }
        }
    }
}
