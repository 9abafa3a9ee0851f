/*
 * Exposes static gl* methods that forward straight to the delegate fields in Delegates. It also
 * offers overloads that accept managed arrays or objects in place of raw pointers. Those overloads
 * pin the argument with a GCHandle, pass its address to the native call and free the handle in a
 * finally block, so the object stays fixed only while the call runs. GetDelegateForExtensionMethod
 * turns a function name into a delegate through wglGetProcAddress, and Delegates uses it to fill
 * its fields.
 */
using System.Security;
using System.Runtime.InteropServices;

namespace CSharpOpenGL
{
	partial class OGL
	{
		public static void glAlphaFunc(int func, float @ref)
		{
		    Delegates.glAlphaFunc(func, @ref);
		}
		public static void glBegin(int mode)
		{
		    Delegates.glBegin(mode);
		}
		public static void glBindTexture(int target, int texture)
		{
		    Delegates.glBindTexture(target, texture);
		}
		public static void glBlendFunc(int sfactor, int dfactor)
		{
		    Delegates.glBlendFunc(sfactor, dfactor);
		}
		public static void glColor4d(double red, double green, double blue, double alpha)
		{
		    Delegates.glColor4d(red, green, blue, alpha);
		}
		public static void glDepthMask(int flag)
		{
		    Delegates.glDepthMask(flag);
		}
		public static void glDisable(int cap)
		{
		    Delegates.glDisable(cap);
		}
		public static void glEnable(int cap)
		{
		    Delegates.glEnable(cap);
		}
		public static void glEnd()
		{
		    Delegates.glEnd();
		}
		/// <summary>
		/// This pointer overload suits callers that already own unmanaged memory, and that memory
		/// must stay valid for n ints during the call.
		/// </summary>
		public static void glGenTextures(int n, [In, Out] System.IntPtr textures)
		{
		    Delegates.glGenTextures(n, textures);
		}
		/// <summary>
		/// textures must hold at least n elements, so n = 3 needs Length &gt;= 3, because the
		/// native call writes n names through the pinned address without checking bounds.
		/// </summary>
		public static void glGenTextures(int n, int[] textures)
		{
		    GCHandle gch = GCHandle.Alloc(textures, GCHandleType.Pinned);
            try
            {
		        Delegates.glGenTextures(n, gch.AddrOfPinnedObject());
		    }
            finally
            {
                // Freeing in finally releases the pin even if the native call throws. A handle
                // left allocated would keep the array fixed in the heap.
                gch.Free();
            }
		}
		public static void glGetFloatv(int pname, [In, Out] System.IntPtr @params)
		{
		    Delegates.glGetFloatv(pname, @params);
		}
        /// <summary>
        /// params must be sized for pname's result, because GL writes that many floats into the
        /// pinned array.
        /// </summary>
        public static void glGetFloatv(int pname, float[] @params)
        {
            GCHandle gch = GCHandle.Alloc(@params, GCHandleType.Pinned);
            try
            {
                Delegates.glGetFloatv(pname, gch.AddrOfPinnedObject());
            }
            finally
            {
                gch.Free();
            }
        }
		public static void glPointParameterf(int pname, float param)
		{
		    Delegates.glPointParameterf(pname, param);
		}
		public static void glPointSize(float size)
		{
		    Delegates.glPointSize(size);
		}
		public static void glPopAttrib()
		{
		    Delegates.glPopAttrib();
		}
		public static void glPushAttrib(int mask)
		{
		    Delegates.glPushAttrib(mask);
		}
		public static void glTexEnvf(int target, int pname, float param)
		{
		    Delegates.glTexEnvf(target, pname, param);
		}
		public static void glTexImage2D(int target, int level, int internalformat, int width, int height, int border, int format, int type, System.IntPtr pixels)
		{
		    Delegates.glTexImage2D(target, level, internalformat, width, height, border, format, type, pixels);
		}
		/// <summary>
		/// pixels is taken as object so that any array type can be passed. GCHandle.Alloc with
		/// Pinned throws ArgumentException for objects whose contents are not blittable.
		/// </summary>
		public static void glTexImage2D(int target, int level, int internalformat, int width, int height, int border, int format, int type, object pixels)
		{
            GCHandle gch = GCHandle.Alloc(pixels, GCHandleType.Pinned);
            try
            {
                Delegates.glTexImage2D(target, level, internalformat, width, height, border, format, type, gch.AddrOfPinnedObject());
            }
            finally
            {
                gch.Free();
            }
		}
		public static void glTexParameteri(int target, int pname, int param)
		{
		    Delegates.glTexParameteri(target, pname, param);
		}
		public static void glVertex3d(double x, double y, double z)
		{
		    Delegates.glVertex3d(x, y, z);
		}
		
		/// <summary>
		/// Looks the name up with wglGetProcAddress, where a zero result means no pointer was
		/// found.
		/// </summary>
		public static System.IntPtr GetFunctionPointerForExtensionMethod(string name)
		{
            return wglGetProcAddress(name);
        }
        public static System.Delegate GetDelegateForExtensionMethod(string name, System.Type signature)
        {
            System.IntPtr pointer = GetFunctionPointerForExtensionMethod(name);
			
		    // Returning null here is what lets the Delegates fields fall back to their Imports
		    // methods through ??.
		    if(pointer == System.IntPtr.Zero)
            {
			    return null;
		    }

		    // signature must be a delegate type whose parameters match the native function,
		    // because the marshaller builds the call from it.
		    return Marshal.GetDelegateForFunctionPointer(pointer, signature);
	    }
	}
}
