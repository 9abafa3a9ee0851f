/*
 * Checks that the CSharpOpenGL wrapper's calls draw in a real OpenGL context, using a 32 by 32
 * OpenTK window: it reads back the red triangle's colour state and two of its pixels.
 */
using CSharpOpenGL;
using OpenTK;
using OpenTK.Graphics.OpenGL;
using Xunit;

namespace Tests
{
  public class CSharpOpenGLTests
  {
    const int GL_TRIANGLES = 0x0004;
    const int GL_DEPTH_TEST = 0x0B71;
    const int GL_CURRENT_COLOR = 0x0B00;

    [Fact]
    public void WrapperDrawsATriangleInAnOpenGLContext()
    {
      using (var window = new GameWindow(32, 32))
      {
        window.MakeCurrent();
        GL.Viewport(0, 0, 32, 32);
        GL.ClearColor(0f, 0f, 0f, 1f);
        GL.Clear(ClearBufferMask.ColorBufferBit);

        OGL.glDisable(GL_DEPTH_TEST);
        OGL.glColor4d(1.0, 0.0, 0.0, 1.0);
        OGL.glBegin(GL_TRIANGLES);
        OGL.glVertex3d(-1, -1, 0);
        OGL.glVertex3d(1, -1, 0);
        OGL.glVertex3d(0, 1, 0);
        OGL.glEnd();
        GL.Finish();

        var colour = new float[4];
        OGL.glGetFloatv(GL_CURRENT_COLOR, colour);
        Assert.Equal(new float[] { 1, 0, 0, 1 }, colour);

        var centre = new byte[4];
        // ReadPixels counts from the bottom-left, and the triangle's corners land at (0,0), (32,0)
        // and (16,32). Row 12 is covered from x 6 to 26, which includes x 16, while row 30 is
        // covered only from x 15 to 17, so (1,30) keeps the black clear colour.
        GL.ReadPixels(16, 12, 1, 1, PixelFormat.Rgba, PixelType.UnsignedByte, centre);
        var corner = new byte[4];
        GL.ReadPixels(1, 30, 1, 1, PixelFormat.Rgba, PixelType.UnsignedByte, corner);
        Assert.Equal(new byte[] { 255, 0, 0, 255 }, centre);
        Assert.Equal(new byte[] { 0, 0, 0, 255 }, corner);
      }
    }
  }
}
