/*
 * Binds OpenGL functions by export name through P/Invoke; each C# name is the GL name without its
 * gl prefix. Enumerants pass as plain ints, so callers hand over raw GL constant values. Every
 * call needs a GL context current on the calling thread.
 */
using System.Runtime.InteropServices;
using System.Security;

namespace CSharpOpenGL
{
    /// <summary>
    /// The OpenGL 1.x entry points the library exports by name. "opengl32" is the system OpenGL
    /// library; CSharpOpenGL.dll.config maps it on other systems.
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    internal static class Imports
    {
        const string Library = "opengl32";

        [DllImport(Library, EntryPoint = "glAlphaFunc")]
        internal static extern void AlphaFunc(int func, float @ref);
        [DllImport(Library, EntryPoint = "glBegin")]
        internal static extern void Begin(int mode);
        [DllImport(Library, EntryPoint = "glBindTexture")]
        internal static extern void BindTexture(int target, int texture);
        [DllImport(Library, EntryPoint = "glBlendFunc")]
        internal static extern void BlendFunc(int sfactor, int dfactor);
        [DllImport(Library, EntryPoint = "glColor4d")]
        internal static extern void Color4d(double red, double green, double blue, double alpha);
        /// <summary>
        /// GL's boolean travels as an int: zero turns depth writes off, and nonzero turns them on.
        /// </summary>
        [DllImport(Library, EntryPoint = "glDepthMask")]
        internal static extern void DepthMask(int flag);
        [DllImport(Library, EntryPoint = "glDisable")]
        internal static extern void Disable(int cap);
        [DllImport(Library, EntryPoint = "glEnable")]
        internal static extern void Enable(int cap);
        [DllImport(Library, EntryPoint = "glEnd")]
        internal static extern void End();
        /// <summary>
        /// textures must point to room for n ints, which GL fills with new texture names.
        /// </summary>
        [DllImport(Library, EntryPoint = "glGenTextures")]
        internal static extern void GenTextures(int n, [In, Out] System.IntPtr textures);
        /// <summary>
        /// params must point to room for as many floats as pname yields.
        /// </summary>
        [DllImport(Library, EntryPoint = "glGetFloatv")]
        internal static extern void GetFloatv(int pname, [In, Out] System.IntPtr @params);
        [DllImport(Library, EntryPoint = "glPointParameterf")]
        internal static extern void PointParameterf(int pname, float param);
        [DllImport(Library, EntryPoint = "glPointSize")]
        internal static extern void PointSize(float size);
        /// <summary>
        /// Restores the state groups saved by the matching PushAttrib, so the two calls must pair.
        /// </summary>
        [DllImport(Library, EntryPoint = "glPopAttrib")]
        internal static extern void PopAttrib();
        [DllImport(Library, EntryPoint = "glPushAttrib")]
        internal static extern void PushAttrib(int mask);
        [DllImport(Library, EntryPoint = "glTexEnvf")]
        internal static extern void TexEnvf(int target, int pname, float param);
        /// <summary>
        /// pixels points to width by height texels in format and type; for example, 64x64 RGBA
        /// unsigned bytes need 16384 bytes.
        /// </summary>
        [DllImport(Library, EntryPoint = "glTexImage2D")]
        internal static extern void TexImage2D(int target, int level, int internalformat, int width, int height, int border, int format, int type, System.IntPtr pixels);
        [DllImport(Library, EntryPoint = "glTexParameteri")]
        internal static extern void TexParameteri(int target, int pname, int param);
        [DllImport(Library, EntryPoint = "glVertex3d")]
        internal static extern void Vertex3d(double x, double y, double z);
    }
}
