/*
 * Binds each OpenGL entry point the program uses to a callable delegate. It prefers a function
 * pointer resolved at run time and otherwise falls back to the matching method in Imports. Each
 * nested delegate type fixes the managed signature used to marshal one native call, and each
 * static field pairs a GL function name with its type. The fields are filled in once, when the
 * class is first touched, so every lookup result is fixed from then on. OGL forwards its public
 * gl* methods to these fields, and its GetDelegateForExtensionMethod performs the lookup.
 */
using System.Security;
using System.Runtime.InteropServices;

namespace CSharpOpenGL
{
    /// <summary>
    /// The nested delegate types must match the native parameter order and sizes exactly, because a
    /// mismatch corrupts the native call rather than failing to compile. int carries GL enums,
    /// bitfields and booleans throughout.
    /// </summary>
    class Delegates
    {
        [SuppressUnmanagedCodeSecurity]
		public delegate void AlphaFunc
		(
		    int func, 
			float @ref
		);
        /// <summary>
        /// Begin opens a primitive that End closes, and the Vertex3d and Color4d calls that
        /// describe it go between the two.
        /// </summary>
        [SuppressUnmanagedCodeSecurity]
		public delegate void Begin
		(
		    int mode
		);
        [SuppressUnmanagedCodeSecurity]
		public delegate void BindTexture
		(
		    int target,
			int texture
		);
        [SuppressUnmanagedCodeSecurity]
		public delegate void BlendFunc
		(
		    int sfactor, 
			int dfactor
		);
        [SuppressUnmanagedCodeSecurity]
		public delegate void Color4d
		(
		    double red, 
			double green, 
			double blue, 
			double alpha
		);
        /// <summary>
        /// DepthMask takes the GL boolean as an int, so callers pass 0 or 1 rather than a C# bool.
        /// </summary>
        [SuppressUnmanagedCodeSecurity]
		public delegate void DepthMask
		(
		    int flag
		);
        [SuppressUnmanagedCodeSecurity]
		public delegate void Disable
		(
		    int cap
		);
        [SuppressUnmanagedCodeSecurity]
		public delegate void Enable
		(
		    int cap
		);
        [SuppressUnmanagedCodeSecurity]
		public delegate void End
		();
        /// <summary>
        /// GenTextures writes n texture names through the IntPtr, so the buffer must have room for
        /// n 32-bit ints. OGL adds a pinned int[] overload for this.
        /// </summary>
        [SuppressUnmanagedCodeSecurity]
		public delegate void GenTextures
		(
		    int n, 
			[In, Out] System.IntPtr textures
		);
        /// <summary>
        /// GetFloatv writes through the pointer as many floats as pname calls for, for example 16
        /// for a 4x4 matrix query.
        /// </summary>
        [SuppressUnmanagedCodeSecurity]
		public delegate void GetFloatv
		(
		    int pname, 
			[In, Out] System.IntPtr @params
		);
        [SuppressUnmanagedCodeSecurity]
		public delegate void PointParameterf
		(
		    int pname, 
			float param
		);
        [SuppressUnmanagedCodeSecurity]
		public delegate void PointSize
		(
		    float size
		);
        /// <summary>
        /// PopAttrib restores the state saved by the latest PushAttrib, so each pop must follow a
        /// matching push.
        /// </summary>
        [SuppressUnmanagedCodeSecurity]
		public delegate void PopAttrib
		();
        [SuppressUnmanagedCodeSecurity]
		public delegate void PushAttrib
		(
		    int mask
		);
        [SuppressUnmanagedCodeSecurity]
		public delegate void TexEnvf
		(
		    int target, 
			int pname, 
			float param
		);
        /// <summary>
        /// TexImage2D takes pixels as a raw pointer. OGL's object overload keeps that data pinned
        /// only for the duration of this call.
        /// </summary>
        [SuppressUnmanagedCodeSecurity]
		public delegate void TexImage2D
		(
		    int target, 
			int level, 
			int internalformat, 
			int width, 
			int height, 
			int border, 
			int format, 
			int type, 
			System.IntPtr pixels
		);
        [SuppressUnmanagedCodeSecurity]
		public delegate void TexParameteri
		(
		    int target, 
			int pname, 
			int param
		);
        [SuppressUnmanagedCodeSecurity]
		public delegate void Vertex3d
		(
		    double x, 
			double y, 
			double z
		);
		
		/// <summary>
		/// Casting a null Delegate yields null, so ?? picks the Imports method whenever
		/// GetDelegateForExtensionMethod finds no pointer for the name. For example, if the lookup
		/// for "glAlphaFunc" returns zero, this field is bound to Imports.AlphaFunc.
		/// </summary>
		public static Delegates.AlphaFunc glAlphaFunc =
		    (Delegates.AlphaFunc)OGL.GetDelegateForExtensionMethod("glAlphaFunc", typeof(Delegates.AlphaFunc)) ??
		    new Delegates.AlphaFunc(CSharpOpenGL.Imports.AlphaFunc);
		public static Delegates.Begin glBegin =
		    (Delegates.Begin)OGL.GetDelegateForExtensionMethod("glBegin", typeof(Delegates.Begin)) ??
		    new Delegates.Begin(CSharpOpenGL.Imports.Begin);
		public static Delegates.BindTexture glBindTexture =
		    (Delegates.BindTexture)OGL.GetDelegateForExtensionMethod("glBindTexture", typeof(Delegates.BindTexture)) ??
		    new Delegates.BindTexture(CSharpOpenGL.Imports.BindTexture);
		public static Delegates.BlendFunc glBlendFunc =
		    (Delegates.BlendFunc)OGL.GetDelegateForExtensionMethod("glBlendFunc", typeof(Delegates.BlendFunc)) ??
		    new Delegates.BlendFunc(CSharpOpenGL.Imports.BlendFunc);
		public static Delegates.Color4d glColor4d =
		    (Delegates.Color4d)OGL.GetDelegateForExtensionMethod("glColor4d", typeof(Delegates.Color4d)) ??
		    new Delegates.Color4d(CSharpOpenGL.Imports.Color4d);
		public static Delegates.DepthMask glDepthMask =
		    (Delegates.DepthMask)OGL.GetDelegateForExtensionMethod("glDepthMask", typeof(Delegates.DepthMask)) ??
		    new Delegates.DepthMask(CSharpOpenGL.Imports.DepthMask);
		public static Delegates.Disable glDisable =
		    (Delegates.Disable)OGL.GetDelegateForExtensionMethod("glDisable", typeof(Delegates.Disable)) ??
		    new Delegates.Disable(CSharpOpenGL.Imports.Disable);
		public static Delegates.Enable glEnable =
		    (Delegates.Enable)OGL.GetDelegateForExtensionMethod("glEnable", typeof(Delegates.Enable)) ??
		    new Delegates.Enable(CSharpOpenGL.Imports.Enable);
		public static Delegates.End glEnd =
		    (Delegates.End)OGL.GetDelegateForExtensionMethod("glEnd", typeof(Delegates.End)) ??
		    new Delegates.End(CSharpOpenGL.Imports.End);
		/// <summary>
		/// Each name string goes straight to the pointer lookup, so it must match the exported GL
		/// name exactly. A misspelt name falls back to Imports without any error.
		/// </summary>
		public static Delegates.GenTextures glGenTextures =
		    (Delegates.GenTextures)OGL.GetDelegateForExtensionMethod("glGenTextures", typeof(Delegates.GenTextures)) ??
		    new Delegates.GenTextures(CSharpOpenGL.Imports.GenTextures);
		public static Delegates.GetFloatv glGetFloatv =
		    (Delegates.GetFloatv)OGL.GetDelegateForExtensionMethod("glGetFloatv", typeof(Delegates.GetFloatv)) ??
		    new Delegates.GetFloatv(CSharpOpenGL.Imports.GetFloatv);
		public static Delegates.PointParameterf glPointParameterf =
		    (Delegates.PointParameterf)OGL.GetDelegateForExtensionMethod("glPointParameterf", typeof(Delegates.PointParameterf)) ??
		    new Delegates.PointParameterf(CSharpOpenGL.Imports.PointParameterf);
		public static Delegates.PointSize glPointSize =
		    (Delegates.PointSize)OGL.GetDelegateForExtensionMethod("glPointSize", typeof(Delegates.PointSize)) ??
		    new Delegates.PointSize(CSharpOpenGL.Imports.PointSize);
		public static Delegates.PopAttrib glPopAttrib =
		    (Delegates.PopAttrib)OGL.GetDelegateForExtensionMethod("glPopAttrib", typeof(Delegates.PopAttrib)) ??
		    new Delegates.PopAttrib(CSharpOpenGL.Imports.PopAttrib);
		public static Delegates.PushAttrib glPushAttrib =
		    (Delegates.PushAttrib)OGL.GetDelegateForExtensionMethod("glPushAttrib", typeof(Delegates.PushAttrib)) ??
		    new Delegates.PushAttrib(CSharpOpenGL.Imports.PushAttrib);
		public static Delegates.TexEnvf glTexEnvf =
		    (Delegates.TexEnvf)OGL.GetDelegateForExtensionMethod("glTexEnvf", typeof(Delegates.TexEnvf)) ??
		    new Delegates.TexEnvf(CSharpOpenGL.Imports.TexEnvf);
		public static Delegates.TexImage2D glTexImage2D =
		    (Delegates.TexImage2D)OGL.GetDelegateForExtensionMethod("glTexImage2D", typeof(Delegates.TexImage2D)) ??
		    new Delegates.TexImage2D(CSharpOpenGL.Imports.TexImage2D);
		public static Delegates.TexParameteri glTexParameteri =
		    (Delegates.TexParameteri)OGL.GetDelegateForExtensionMethod("glTexParameteri", typeof(Delegates.TexParameteri)) ??
		    new Delegates.TexParameteri(CSharpOpenGL.Imports.TexParameteri);
		/// <summary>
		/// These initializers run in textual order the first time Delegates is used, and their
		/// lookups are never repeated afterwards.
		/// </summary>
		public static Delegates.Vertex3d glVertex3d =
		    (Delegates.Vertex3d)OGL.GetDelegateForExtensionMethod("glVertex3d", typeof(Delegates.Vertex3d)) ??
		    new Delegates.Vertex3d(CSharpOpenGL.Imports.Vertex3d);
	}
}
