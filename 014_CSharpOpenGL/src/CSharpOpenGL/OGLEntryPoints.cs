namespace CSharpOpenGL
{
	partial class OGL
	{
		/// <summary>
		/// The address of an entry point in the OpenGL context current on this thread (OpenTK
		/// asks the platform: wgl, glX, CGL or EGL); zero without a current context or entry point.
		/// </summary>
		static System.IntPtr wglGetProcAddress(string name)
		{
		    var context = OpenTK.Graphics.GraphicsContext.CurrentContext as OpenTK.Graphics.IGraphicsContextInternal;
		    if (context == null)
		        return System.IntPtr.Zero;
		    return context.GetAddress(name);
		}
	}
}
