// Stand-in for an Eto platform: a headless one. Every Eto handler interface gets one handler
// (made at run time, see HandlerBuilder) backed by HeadlessHandler's value store, so that Eto
// views, dialogs, forms and view models can be created and driven from code without drawing.
using System;
using System.Linq;
using Eto.Forms;

namespace Eto.Headless
{
  public class HeadlessPlatform : Platform
  {
    static readonly object s_lock = new object();

    public HeadlessPlatform()
    {
      var handlers = typeof(Platform).Assembly.GetTypes()
        .Where(t => t.IsInterface && (t.IsPublic || t.IsNestedPublic) && t.IsNested && t.Name.StartsWith("I") && t.Name.EndsWith("Handler"));
      foreach (var handler in handlers)
      {
        var type = handler;
        Add(type, () => Create(type));
      }
      Add(typeof(Drawing.IGraphicsPath), () => Create(typeof(Drawing.IGraphicsPath)));
    }

    static object Create(Type handlerInterface)
    {
      var handler = (HeadlessHandler)Activator.CreateInstance(HandlerBuilder.TypeFor(handlerInterface));
      handler.HandlerType = handlerInterface;
      return handler;
    }

    public override string ID => "Headless";

    public override bool IsDesktop => true;

    /// <summary>
    /// Raised when a window, dialog, message box or common dialog is shown. A handler may drive
    /// it (set values, click buttons, close it with a result) or set Result; Show and ShowModal
    /// return when the handlers have run. Handlers see every window shown on any thread.
    /// </summary>
    public static event EventHandler<ShowingEventArgs> Showing;

    internal static void OnShowing(ShowingEventArgs e) => Showing?.Invoke(null, e);

    /// <summary>
    /// Makes the headless platform the Eto platform of this process and attaches an Eto
    /// Application to it, once; later calls return the same platform.
    /// </summary>
    public static Platform Start()
    {
      lock (s_lock)
      {
        if (Platform.Instance is HeadlessPlatform && Application.Instance != null) return Platform.Instance;
        var platform = Platform.Instance as HeadlessPlatform ?? new HeadlessPlatform();
        Platform.Initialize(platform);
        if (Application.Instance == null) new Application(platform).Attach();
        return platform;
      }
    }
  }
}
