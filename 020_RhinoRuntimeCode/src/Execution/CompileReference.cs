/*
 * Describes an input to compilation, built from a file path or a loaded assembly by the static
 * factories. It can be turned into a Roslyn MetadataReference when its file exists and, for
 * libraries, loaded as an assembly. Equality and hashing use the name and the existence flag but
 * never the path. As a result, references to same-named files in different folders compare equal.
 */
using System;
using System.IO;
using System.Reflection;
using System.Text;

using Microsoft.CodeAnalysis;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Execution
{
    public abstract class CompileReference : IEquatable<CompileReference>
    {
        public string Name { get; protected set; } = string.Empty;
        public string Path { get; protected set; } = string.Empty;
        public bool PathExists { get; protected set; }
        public bool IsLibrary { get; protected set; }

        /// <summary>
        /// PathReference computes this from its path and AssemblyReference from its assembly name,
        /// so the version does not change an assembly's signature.
        /// </summary>
        public abstract string Signature { get; }

        protected CompileReference()
        {
        }
        
        public static CompileReference FromPath(string path)
        {
            return new PathReference(path);
        }

        public static CompileReference FromAssembly(Assembly assembly)
        {
            return new AssemblyReference(assembly);
        }

        public static CompileReference FromAssembly(Type type)
        {
            return new AssemblyReference(type.Assembly);
        }

        public static CompileReference FromCompiledLanguageLibrary(ICompiledLanguageLibrary library, string path)
        {
            return new LibraryReference(library, path);
        }

        public bool TryCreateMetadataReference(out MetadataReference? metadataReference)
        {
            metadataReference = null;

            // PathExists is fixed at construction, so a file deleted since then is not detected
            // here.
            if (PathExists)
            {
                metadataReference = MetadataReference.CreateFromFile(Path);

                return true;
            }

            return false;
        }

        public virtual bool TryLoad()
        {
            return TryLoad(out _);
        }

        public virtual bool TryLoad(out Assembly? assembly)
        {
            // Only library files are loaded, through LibraryFile; any other path reports false
            // with a null assembly.
            if (IsLibrary)
            {
                return LibraryFile.TryLoadLibrary(Path, out assembly);
            }

            assembly = null;

            return false;
        }

        public bool Equals(CompileReference? other)
        {
            if (other is null) return false;

            // Path and version are not compared: two references with the same name and existence
            // flag are equal even at different locations.
            return Name == other.Name && PathExists == other.PathExists;
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as CompileReference);
        }

        public override int GetHashCode()
        {
            // Hashes only the name, which Equals always compares, keeping equal references in the
            // same bucket.
            return Name.GetHashCode();
        }

        public override string ToString()
        {
            var builder = new StringBuilder();
            builder.Append(Name);
            builder.Append(" @ ");
            builder.Append(Path);
            return builder.ToString();
        }
    }

    internal class PathReference : CompileReference
    {
        public PathReference(string path)
        {
            // Starts as the full file name and is replaced below by the name without extension
            // when the path is a library file.
            Name = System.IO.Path.GetFileName(path);
            Path = path;
            PathExists = File.Exists(Path);
            IsLibrary = Path.IsLibraryFile();

            if (IsLibrary)
            {
                Name = System.IO.Path.GetFileNameWithoutExtension(path);
            }
        }

        public override string Signature => StorageCharData.ComputeSignature(Path);
    }

    internal class AssemblyReference : CompileReference
    {
        public Assembly Assembly { get; }
        public Version Version { get; }

        public AssemblyReference(Assembly assembly)
        {
            // Dynamic assemblies have no file location to reference, so they are rejected up
            // front.
            if (assembly.IsDynamic)
            {
                throw new ArgumentException("Can not reference assembly that is not stored");
            }

            Assembly = assembly;
            // Set without checking the file, and TryLoad is overridden to hand back this already
            // loaded assembly instead of loading from Path.
            IsLibrary = true;

            AssemblyName assemblyName = assembly.GetName();
            Name = assemblyName.Name;
            Version = assemblyName.Version;
            Path = Assembly.Location;
            // Location is empty for assemblies loaded from bytes, which gives PathExists false and
            // no metadata reference.
            PathExists = !string.IsNullOrEmpty(Path) && File.Exists(Path);
        }

        /// <summary>
        /// Always succeeds because the assembly is already loaded.
        /// </summary>
        public override bool TryLoad() => true;
        public override bool TryLoad(out Assembly? assembly)
        {
            assembly = Assembly;
            return true;
        }

        public override string Signature => StorageCharData.ComputeSignature(Name);

        public override int GetHashCode()
        {
            return Name.GetHashCode();
        }

        public override string ToString()
        {
            var builder = new StringBuilder();
            builder.Append(Name);
            // Places the exact-version comparison marker between the name and the version,
            // followed by " @ " and the location.
            builder.Append(PackageSpec.GetCompareRuleString(PackageSpec.VersionCompareRule.Exact));
            builder.Append(Version);
            builder.Append(" @ ");
            builder.Append(Path);
            return builder.ToString();
        }
    }
}
