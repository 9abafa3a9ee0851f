// Stand-in for the host's render window: here only the ids of its standard channels (no renderer runs).
namespace Rhino.Render
{
  public class RenderWindow
  {
    RenderWindow() { }
    public enum StandardChannels
    {
      None = 0, Red, Green, Blue, Alpha, RGBA, RGB, DistanceFromCamera, NormalX, NormalY, NormalZ, NormalXYZ,
      LuminanceRed, LuminanceGreen, LuminanceBlue, BackgroundLuminanceRed, BackgroundLuminanceGreen, BackgroundLuminanceBlue,
      MaterialIds, ObjectIds, Wireframe, AlbedoRed, AlbedoGreen, AlbedoBlue, AlbedoRGB, NormalMapTangent
    }
    /// <summary>The channel's id: a fixed id per standard channel, made from its name.</summary>
    public static System.Guid ChannelId(StandardChannels channel)
    {
      if (channel == StandardChannels.None) return System.Guid.Empty;
      using (var md5 = System.Security.Cryptography.MD5.Create())
        return new System.Guid(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes("Rhino.Render.RenderWindow.StandardChannels." + channel)));
    }
  }
}
