using System;
using System.Reflection;

namespace Rhino.Runtime.Code.Languages
{
    /// <summary>
    /// Represents an assembly used by the runtime.
    /// </summary>
    public class RuntimeAssembly : IEquatable<RuntimeAssembly>
    {
        /// <summary>
        /// Gets the name of the library.
        /// </summary>
        public string Name { get; }

        /// <summary>
        /// Gets the location of the library.
        /// </summary>
        public string Location { get; }

        /// <summary>
        /// Initializes a new instance of the <see cref="RuntimeAssembly"/> class with a given <see cref="Assembly"/>.
        /// </summary>
        public RuntimeAssembly(Assembly assembly)
        {
            Name = assembly.GetName().Name;
            var location = assembly.Location;
            // A null or empty location is rejected.
            if (!string.IsNullOrEmpty(location))
            {
                Location = location;
            }
            else
            {
                throw new Exception("Assembly does not have location");
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RuntimeAssembly"/> class with a given location.
        /// </summary>
        public RuntimeAssembly(string location)
        {
            // The name is the file name without its extension, for example C:\libs\Foo.dll gives
            // Foo.
            Name = System.IO.Path.GetFileNameWithoutExtension(location);
            Location = location;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RuntimeAssembly"/> class with a given name and location.
        /// </summary>
        public RuntimeAssembly(string name, string location)
        {
            Name = name;
            Location = location;
        }

        /// <inheritdoc/>
        public bool Equals(RuntimeAssembly other)
        {
            // Equality compares the combined hash of Name and Location, so a null Name or Location
            // throws.
            return other != null && GetHashCode() == other.GetHashCode();
        }

        /// <inheritdoc/>
        public override bool Equals(object obj)
        {
            return Equals(obj as RuntimeAssembly);
        }

        /// <inheritdoc/>
        public override int GetHashCode()
        {
            // The hash is (391 + hash(Name)) * 23 + hash(Location), wrapping on overflow in the
            // default unchecked context.
            return (unchecked(17 * 23) + Name.GetHashCode()) * 23 + Location.GetHashCode();
        }
    }
}
