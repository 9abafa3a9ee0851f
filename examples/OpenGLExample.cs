// 014, the OpenGL wrapper: draws a red triangle through the wrapper in an OpenGL context and
// reads back what was drawn.
using System;
using CSharpOpenGL;
using OpenTK;
using OpenTK.Graphics.OpenGL;

namespace Examples
{
  static class OpenGLExample
  {
    const int GL_TRIANGLES = 0x0004;
    const int GL_CURRENT_COLOR = 0x0B00;

    public static void Run()
    {
      using (var window = new GameWindow(32, 32))
      {
        window.MakeCurrent();
        // The viewport maps clip coordinates -1..1 onto the 32 by 32 pixels, so vertex (-1, -1)
        // lands on pixel (0, 0) and (0, 1) on the top centre (16, 32).
        GL.Viewport(0, 0, 32, 32);
        GL.Clear(ClearBufferMask.ColorBufferBit);

        OGL.glColor4d(1.0, 0.0, 0.0, 1.0);
        OGL.glBegin(GL_TRIANGLES);
        OGL.glVertex3d(-1, -1, 0);
        OGL.glVertex3d(1, -1, 0);
        OGL.glVertex3d(0, 1, 0);
        OGL.glEnd();
        // Finish waits until the drawing is done, so the pixel reads below see the triangle.
        GL.Finish();

        var colour = new float[4];
        OGL.glGetFloatv(GL_CURRENT_COLOR, colour);
        var centre = new byte[4];
        // At row 12 the triangle spans x from 6 to 26, so pixel 16 is inside; at row 30 it spans
        // only x 15 to 17, so pixel (1, 30) is outside.
        GL.ReadPixels(16, 12, 1, 1, PixelFormat.Rgba, PixelType.UnsignedByte, centre);
        var corner = new byte[4];
        GL.ReadPixels(1, 30, 1, 1, PixelFormat.Rgba, PixelType.UnsignedByte, corner);
        Console.WriteLine($"Current colour: {string.Join(", ", colour)}");
        Console.WriteLine($"Pixel inside the triangle: {string.Join(", ", centre)}; outside: {string.Join(", ", corner)}");
      }
    }
  }
}
