/*
 * Base class for inspectors, which are hooks that can check or override package specs and observe
 * code before a run, after a run and on an exception. Inspectors are registered through a static
 * registry that is created on the first Register call. Each process accepts only one inspector.
 * The registry holds the instance that runs these hooks.
 */
using System;
using System.Linq;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Registry;

namespace Rhino.Runtime.Code.Inspection
{
    public abstract class Inspector : IInspector
    {
        #region Members

        /// <summary>
        /// Stays null until the first Register call, so Inspectors returns null before any
        /// inspector is registered.
        /// </summary>
        static InspectorRegistry s_inspectors;
        public static IInspectorRegistry Inspectors => s_inspectors;

        #endregion
        #region Registering

        public static void Register(Inspector inspector)
        {
            if (s_inspectors == null)
            {
                s_inspectors = new InspectorRegistry();
            }

            // Throws whenever the registry already has an entry, so a process can hold one
            // inspector at most.
            if (s_inspectors.Query().Any())
            {
                throw new InspectorException("Currently only one inspector can be registered for each process");
            }

            s_inspectors.Register(inspector);
        }

        #endregion
        #region Constructors

        public InspectorIdentity Id { get; }

        protected Inspector(InspectorIdentity id)
        {
            Id = id;
        }

        #endregion
        #region Abstract methods

        /// <summary>
        /// Returning false stops the registry's chain. overrideSpec is the spec the next inspector
        /// receives.
        /// </summary>
        public abstract bool InspectPackage(PackageSpec spec, out PackageSpec overrideSpec);

        public abstract bool InspectBefore(Code code, Execution.RunContext context);

        public abstract void InspectAfter(Code code, Execution.RunContext context);

        public abstract void InspectException(Code code, Execution.RunContext context, Exception ex);

        #endregion
    }

    public class InspectorException : Exception
    {
        public InspectorException() { }
        public InspectorException(string message) : base(message) { }
        public InspectorException(string message, Exception inner) : base(message, inner) { }
    }
}
