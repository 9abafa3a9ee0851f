// The strongly-typed resource class of My/Resources.resx.
namespace VectorComponents.My.Resources {
    /// <summary>
    /// Gives typed access to resources embedded in this assembly. A ResourceManager built on first
    /// use looks entries up by name, using the Culture set here, or the current UI culture when
    /// Culture is null.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal Resources() {
        }

        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                // The manager is created on the first access and reused after that.
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("VectorComponents.My.Resources.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture {
            get { return resourceCulture; }
            // A culture set here applies to every later lookup made through this class.
            set { resourceCulture = value; }
        }

        internal static System.Drawing.Bitmap Default_24x24_SphericalDistribution {
            get {
                // If no entry has this name, GetObject returns null and the cast passes null
                // through. An entry that is not a Bitmap makes the cast throw.
                object obj = ResourceManager.GetObject("Default_24x24_SphericalDistribution", resourceCulture);
                return ((System.Drawing.Bitmap)(obj));
            }
        }
    }
}
