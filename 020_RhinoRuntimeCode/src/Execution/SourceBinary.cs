namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// Data structure for storing runtime source binaries.
    /// </summary>
    public class SourceBinary
    {
        /// <summary>
        /// Gets the name of the binary, as it appears on nuget.
        /// </summary>
        public string Name { get; }

        /// <summary>
        /// Gets the raw binary assembly.
        /// </summary>
        public byte[] Data { get; }

        /// <summary>
        /// Gets the target OS for the runtime.
        /// </summary>
        public TargetOS TargetOS { get; }

        /// <summary>
        /// Gets the target architecture for the runtime.
        /// </summary>
        public TargetArchitecture TargetArchitecture { get; }

        /// <summary>
        /// Gets the target framework for the runtime.
        /// </summary>
        public TargetFramework TargetFramework { get; }

        /// <summary>
        /// Name and data are stored as given; no check is made for null or for an empty array.
        /// </summary>
        public SourceBinary(string name, byte[] data, TargetOS os, TargetArchitecture architecture, TargetFramework framework)
        {
            Name = name;
            Data = data;
            TargetOS = os;
            TargetArchitecture = architecture;
            TargetFramework = framework;
        }
    }
}
