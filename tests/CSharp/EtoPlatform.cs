// Starts the headless Eto platform for tests that create Eto views, dialogs and view models.
namespace Tests
{
  public static class EtoPlatform
  {
    /// <summary>Makes the headless Eto platform this process's platform (once) and attaches an Eto Application.</summary>
    public static void Start() => Eto.Headless.HeadlessPlatform.Start();
  }
}
