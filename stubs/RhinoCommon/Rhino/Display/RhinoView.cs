// Stand-in for the host's view window: it holds its viewport and draws nothing.
using System;

namespace Rhino.Display
{
  public class RhinoView
  {
    internal RhinoView(RhinoDoc doc, string name)
    {
      Document = doc;
      MainViewport = new RhinoViewport(this, name);
      RuntimeSerialNumber = ++s_next_serial;
      s_views.Add(new WeakReference<RhinoView>(this));
    }
    static uint s_next_serial;
    static readonly System.Collections.Generic.List<WeakReference<RhinoView>> s_views = new System.Collections.Generic.List<WeakReference<RhinoView>>();
    /// <summary>The view with the serial number, or null.</summary>
    public static RhinoView FromRuntimeSerialNumber(uint serialNumber)
    {
      foreach (var w in s_views) if (w.TryGetTarget(out var view) && view.RuntimeSerialNumber == serialNumber) return view;
      return null;
    }
    /// <summary>The view's number for this session (never 0).</summary>
    public uint RuntimeSerialNumber { get; }
    public RhinoDoc Document { get; }
    public RhinoViewport MainViewport { get; }
    public RhinoViewport ActiveViewport => MainViewport;
    public DisplayPipeline DisplayPipeline { get; } = new DisplayPipeline();
    Render.RealtimeDisplayMode m_realtime;
    /// <summary>The view's realtime renderer while its display mode is the realtime one (Raytraced), else null; it keeps its state while the mode stays.</summary>
    public Render.RealtimeDisplayMode RealtimeDisplayMode
    {
      get
      {
        if (ActiveViewport.DisplayMode?.Id != DisplayModeDescription.RaytracedId) m_realtime = null;
        else if (m_realtime == null) m_realtime = new Render.RealtimeDisplayMode();
        return m_realtime;
      }
    }
    public Guid ActiveViewportID => MainViewport.Id;
    public bool Maximized { get; set; }
    public bool Floating { get; set; }
    public System.Drawing.Rectangle ClientRectangle => new System.Drawing.Rectangle(0, 0, MainViewport.Size.Width, MainViewport.Size.Height);
    public System.Drawing.Rectangle ScreenRectangle => ClientRectangle;
    public void Redraw() { }
    /// <summary>A short message over the view: here it goes to the command line.</summary>
    public void ShowToast(string message) { RhinoApp.WriteLine(message); }
    public void ShowToast(string message, int durationSeconds) { ShowToast(message); }
    /// <summary>Closes the view: it leaves its document's view table.</summary>
    public bool Close() { return Document != null && Document.Views.Remove(this); }
    static bool s_enable_drawing = true;
    /// <summary>Whether views redraw; they draw nothing here, the switch is kept and its changes are raised for the active document.</summary>
    public static bool EnableDrawing
    {
      get { return s_enable_drawing; }
      set
      {
        if (s_enable_drawing == value) return;
        s_enable_drawing = value;
        EnableDrawingChanged?.Invoke(null, new ViewEnableDrawingEventArgs(RhinoDoc.ActiveDoc?.RuntimeSerialNumber ?? 0, value));
      }
    }
    public static event EventHandler<ViewEnableDrawingEventArgs> EnableDrawingChanged;
    public static event EventHandler<ViewEventArgs> Create;
    public static event EventHandler<ViewEventArgs> Destroy;
    public static event EventHandler<ViewEventArgs> SetActive;
    public static event EventHandler<ViewEventArgs> Rename;
    public static event EventHandler<ViewEventArgs> Modified;
    internal static void RaiseCreate(RhinoView view) { Create?.Invoke(view, new ViewEventArgs(view)); }
    internal static void RaiseDestroy(RhinoView view) { Destroy?.Invoke(view, new ViewEventArgs(view)); }
    internal static void RaiseRename(RhinoView view) { Rename?.Invoke(view, new ViewEventArgs(view)); }
    internal static void RaiseModified(RhinoView view) { Modified?.Invoke(view, new ViewEventArgs(view)); }
    /// <summary>Redraws the view into a picture of its size: the draw pass runs (analysis modes draw their objects), and the picture holds the background only, as views draw nothing here.</summary>
    public System.Drawing.Bitmap CaptureToBitmap() { return CaptureToBitmap(MainViewport.Size); }
    public System.Drawing.Bitmap CaptureToBitmap(System.Drawing.Size size)
    {
      if (size.Width <= 0 || size.Height <= 0) return null;
      VisualAnalysisMode.DrawAnalysisModes(Document, new DisplayPipeline());
      var bitmap = new System.Drawing.Bitmap(size.Width, size.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
      using (var g = System.Drawing.Graphics.FromImage(bitmap)) g.Clear(System.Drawing.Color.White);
      return bitmap;
    }
    public override string ToString() { return MainViewport.Name; }
  }
}
