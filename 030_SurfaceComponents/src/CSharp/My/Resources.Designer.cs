// The strongly-typed resource class of My/Resources.resx.
namespace SurfaceComponents.My.Resources
{
    [global::System.Diagnostics.DebuggerNonUserCode()]
    [global::System.Runtime.CompilerServices.CompilerGenerated()]
    internal static class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;

        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                    resourceMan = new global::System.Resources.ResourceManager("SurfaceComponents.My.Resources.Resources", typeof(Resources).Assembly);
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture { get; set; }

        internal static global::System.Drawing.Bitmap AreaMoments_24x24
        {
            get { return (global::System.Drawing.Bitmap)ResourceManager.GetObject("AreaMoments_24x24", Culture); }
        }

        internal static global::System.Drawing.Bitmap AreaProperties_24x24
        {
            get { return (global::System.Drawing.Bitmap)ResourceManager.GetObject("AreaProperties_24x24", Culture); }
        }

        internal static global::System.Drawing.Bitmap SrfBoundaries_24x24
        {
            get { return (global::System.Drawing.Bitmap)ResourceManager.GetObject("SrfBoundaries_24x24", Culture); }
        }
    }
}
