using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code
{
    /// <summary>
    /// Describes a parameter by its runtime Type. Equality and hashing use Type alone, so
    /// DefaultValue and the names never affect them.
    /// </summary>
    public class ParamType : ISerializable, IEquatable<ParamType>
    {
        /// <summary>
        /// Get a parameter for an <see cref="IEnumerable{T}"/>.
        /// </summary>
        public static ParamType IEnumerableFrom(ParamType paramType)
        {
            return IEnumerableFrom(paramType.Type);
        }

        /// <summary>
        /// Get a parameter for an <see cref="IEnumerable{T}"/>.
        /// </summary>
        public static ParamType IEnumerableFrom(Type type)
        {
            return GenericFrom(typeof(IEnumerable<>), type);
        }

        /// <summary>
        /// Get a parameter for an <see cref="IList{T}"/>.
        /// </summary>
        public static ParamType IListFrom(ParamType paramType)
        {
            return IListFrom(paramType.Type);
        }

        /// <summary>
        /// Get a parameter for an <see cref="IList{T}"/>.
        /// </summary>
        public static ParamType IListFrom(Type type)
        {
            return GenericFrom(typeof(IList<>), type);
        }

        /// <summary>
        /// Get a parameter for an <see cref="IDictionary{TKey, TValue}"/>.
        /// </summary>
        public static ParamType IDictionaryFrom(ParamType keyParamType, ParamType valueParamType)
        {
            return IDictionaryFrom(keyParamType.Type, valueParamType.Type);
        }

        /// <summary>
        /// Get a parameter for an <see cref="IDictionary{TKey, TValue}"/>.
        /// </summary>
        public static ParamType IDictionaryFrom(Type keyType, Type valueType)
        {
            return GenericFrom(typeof(IDictionary<,>), keyType, valueType);
        }

        /// <summary>
        /// Construct a string generic <see cref="ParamType"/> from the given <see cref="ParamType"/> and
        /// template substitution types in <paramref name="paramTypes"/>.
        /// </summary>
        public static ParamType GenericFrom(ParamType genericParamType, params ParamType[] paramTypes)
        {
            return GenericFrom(genericParamType.Type, paramTypes);
        }

        /// <summary>
        /// Construct a string generic <see cref="ParamType"/> from the given <see cref="Type"/> and
        /// template substitution types in <paramref name="paramTypes"/>.
        /// </summary>
        public static ParamType GenericFrom(Type genericType, params ParamType[] paramTypes)
        {
            return GenericFrom(genericType, paramTypes.Select(p => p.Type).ToArray());
        }

        /// <summary>
        /// Construct a string generic <see cref="ParamType"/> from the given <see cref="ParamType"/> and
        /// template substitution types in <paramref name="types"/>.
        /// </summary>
        public static ParamType GenericFrom(ParamType genericParamType, params Type[] types)
        {
            return GenericFrom(genericParamType.Type, types);
        }

        /// <summary>
        /// Construct a string generic <see cref="ParamType"/> from the given <see cref="Type"/> and
        /// template substitution types in <paramref name="types"/>.
        /// </summary>
        public static ParamType GenericFrom(Type genericType, params Type[] types)
        {
            // MakeGenericType throws unless genericType is an open generic definition that takes
            // exactly as many arguments as given, e.g. IList<> with one type.
            return new ParamType(genericType.MakeGenericType(types));
        }

        /// <summary>
        /// Gets the <see cref="ParamType"/> that represents any type and thus accepts any value.
        /// </summary>
        public static ParamType Any { get; } = new ParamType();

        /// <summary>
        /// Gets whether the given <paramref name="name"/> is the name of a primitive type.
        /// </summary>
        public static bool IsPrimitiveType(string name) => TypeExtensions.IsPrimitive(name);

        /// <summary>
        /// Gets whether the given <paramref name="type"/> is a generic type of the <paramref name="genericType"/>.
        /// </summary>
        public static bool IsGenericType(Type type, Type genericType)
        {
            return TypeExtensions.IsGenericType(type, genericType);
        }

        /// <summary>
        /// Try to get a <see cref="ParamType"/> from the specified <paramref name="name"/>.
        /// </summary>
        /// <remarks>
        /// This will return true only if the name represents a primitive type.
        /// </remarks>
        public static bool TryGetPrimitiveType(string name, out ParamType paramType)
        {
            // paramType is null whenever false is returned.
            paramType = null;
            if (!TypeExtensions.TryGetPrimitiveType(name, out Type type))
            {
                return false;
            }

            paramType = new ParamType(type);
            return true;
        }

        /// <summary>
        /// Try to get a <see cref="ParamType"/> from the specified <paramref name="name"/>.
        /// </summary>
        public static bool TryGetType(string name, out ParamType paramType)
        {
            // Primitive names are tried first, so they win over any loaded type with the same
            // name.
            if (TryGetPrimitiveType(name, out paramType))
            {
                return true;
            }

            if (!TypeExtensions.TryGetLoadedType(name, out Type type))
            {
                return false;
            }

            paramType = new ParamType(type);
            return true;
        }

        /// <summary>
        /// Try to get a <see cref="ParamType"/> from the specified <paramref name="namespaces"/> and <paramref name="name"/>.
        /// </summary>
        public static bool TryGetType(IEnumerable<string> namespaces, string name, out ParamType paramType)
        {
            if (TryGetPrimitiveType(name, out paramType))
            {
                return true;
            }
 
            if (!TypeExtensions.TryGetLoadedType(namespaces, name, out Type type))
            {
                return false;
            }

            paramType = new ParamType(type);
            return true;
        }

        /// <summary>
        /// Gets a semi-programmatic code representation of the specified <paramref name="type"/>.
        /// </summary>
        public static string GetTypeRepr(Type type, bool full = true)
        {
            return TypeExtensions.GetTypeRepr(type, full);
        }

        /// <summary>
        /// Gets the underlying <see cref="Type"/> of this parameter.
        /// </summary>
        public Type Type { get; protected set; } = typeof(object);

        /// <summary>
        /// Gets or sets a default value for this parameter if it exists.
        /// </summary>
        public object DefaultValue { get; protected set; }

        /// <summary>
        /// Gets the name of the parameter type.
        /// </summary>
        /// <remarks>
        /// This represents a semi-programmatic code format of a parameter type.
        /// To get just the name of the underlying type, use <see cref="Type"/>.
        /// </remarks>
        public string Name { get; protected set; } = typeof(object).GetTypeRepr(full: false);

        /// <summary>
        /// Gets the name of the parameter type with namespace.
        /// </summary>
        /// <remarks>
        /// This represents a semi-programmatic code format of a parameter type.
        /// To get just the name of the underlying type, use <see cref="Type"/>.
        /// </remarks>
        public string FullName { get; protected set; } = typeof(object).GetTypeRepr(full: true);

        /// <summary>
        /// Gets the signature of this parameter type.
        /// </summary>
        public string Signature => StorageCharData.ComputeSignature(FullName);
        
        /// <summary>
        /// Gets whether this is a 'primitive' type.
        /// </summary>
        public bool IsPrimitive { get; protected set; } = true;

        /// <summary>
        /// Used for deserialization. It leaves Type as object, IsPrimitive true and DefaultValue
        /// null until Read runs. Any is built this way too, so it equals a ParamType of object.
        /// </summary>
        [DataConstructor]
        protected ParamType() { }

        public ParamType(Type type)
        {
            if (type is null) { throw new ArgumentNullException(nameof(type)); }
            Type = type;
            // Name, FullName, IsPrimitive and DefaultValue are all derived from Type and must be
            // refreshed whenever Type changes.
            SetFromType();
        }

        public string GetShortTypeName(IEnumerable<string> namespaces)
        {
            var typeNamespace = Type.Namespace;
            var name = FullName;

            // Types in the global namespace have no namespace, so they always keep the full name.
            // namespaces must not be null.
            if (!string.IsNullOrEmpty(typeNamespace) && namespaces.Contains(typeNamespace))
            {
                name = Name;
            }

            return name;
        }

        private void SetFromType()
        {
            Name = Type.GetTypeRepr(full: false);
            FullName = Type.GetTypeRepr(full: true);
            IsPrimitive = TypeExtensions.IsPrimitive(Name);
            DefaultValue = Type.GetDefaultValue();
        }

        public static bool operator !=(ParamType left, ParamType right)
        {
            return !(left == right);
        }

        public static bool operator ==(ParamType left, ParamType right)
        {
            // Two nulls are equal, and a null never equals an instance.
            if (left is null) { return right is null; /* Will only return true if null. */ }
            return left.Equals(right);
        }

        public virtual bool Equals(ParamType other)
        {
            if (other is null) { return false; }
            return Type.Equals(other.Type);
        }

        public override bool Equals(object obj)
        {
            if (obj is null) { return false; }
            if (object.ReferenceEquals(this, obj)) { return true; }
            return Equals(obj as ParamType);
        }

        public override int GetHashCode()
        {
            return Type.GetHashCode();
        }

        public virtual void Read(IReader reader)
        {
            // When the name is missing or cannot be resolved, Type keeps its current value, which
            // is object for an instance built by the data constructor.
            if (reader.TryReadString("name", out string typeName))
            {
                reader.TryReadString("assembly", out string assemblyName);
                if (TryResolveType(typeName, assemblyName, out Type resolvedType))
                {
                    Type = resolvedType;
                }
            }
            // Runs even when nothing resolved, so the derived fields always match Type.
            SetFromType();
        }

        public virtual void Write(IWriter writer)
        {
            writer.WriteString("name", Type.FullName);
            // Primitive types are stored by name only, and Read resolves them without an assembly.
            if (IsPrimitive) { return; }
            writer.WriteString("assembly", Type.Assembly.GetName().Name);
        }

        private static bool TryResolveType(string typeName, string assemblyName, out Type type)
        {
            type = null;

            if (string.IsNullOrEmpty(typeName))
            {
                return false;
            }

            // Primitives first.
            if (TypeExtensions.TryGetPrimitiveType(typeName, out Type primitiveType))
            {
                type = primitiveType;
                return true;
            }

            // Example: "Ns.Point" with assembly "Lib" becomes "Ns.Point, Lib".
            string qualifiedName = string.IsNullOrEmpty(assemblyName)
                ? typeName
                : $"{typeName}, {assemblyName}";

            // Any exception from this lookup is swallowed so that the loaded-assembly search below
            // still runs.
            try
            {
                // Use assembly-qualified form first for most reliable matching.
                Type resolved = System.Type.GetType(
                    qualifiedName,
                    assemblyResolver: ResolveAssembly,
                    typeResolver: ResolveTypeFromAssembly,
                    throwOnError: false);
                if (resolved != null)
                {
                    type = resolved;
                    return true;
                }
            }
            catch
            {
                // Ignore and fall through to other lookups.
            }

            // Fallback: search already-loaded assemblies directly.
            return TypeExtensions.TryGetLoadedType(typeName, out type);
        }

        /// <summary>
        /// Matches only assemblies already loaded in the current domain, by simple name and
        /// ignoring case. Version and culture in the stored name are therefore not compared.
        /// Returns null when nothing matches.
        /// </summary>
        static Assembly ResolveAssembly(AssemblyName name)
        {
            foreach (var assembly in AppDomain.CurrentDomain.GetAssemblies())
            {
                if (String.Equals(assembly.GetName().Name, name.Name, StringComparison.OrdinalIgnoreCase))
                    return assembly;
            }
            return null;
        }

        /// <summary>
        /// assembly is null when the name carries no assembly part, and then every loaded assembly
        /// is searched.
        /// </summary>
        static Type ResolveTypeFromAssembly(Assembly assembly, string typeName, bool ignoreCase)
        {
            if (assembly is not null)
            {
                return assembly.GetType(typeName, throwOnError: false, ignoreCase: ignoreCase);
            }
            return TypeExtensions.TryGetLoadedType(typeName, out var type) ? type : null;
        }
    }
}
