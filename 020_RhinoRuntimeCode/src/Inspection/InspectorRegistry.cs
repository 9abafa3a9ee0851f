/*
 * Stores inspectors by identity and runs each inspection hook across all of them. Registration
 * rejects a duplicate Id before anything is stored, and it logs and raises OnRegistered only on
 * success. The filtering methods return new registries over the matching entries and leave this
 * one unchanged. InspectPackage and InspectBefore stop at the first inspector that returns false,
 * while InspectAfter and InspectException always call every inspector.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Registry;

namespace Rhino.Runtime.Code.Inspection
{
    sealed class InspectorRegistry : SimpleRegistry<IInspector, InspectorIdentity, InspectorSpec, InspectorRegistry>, IInspectorRegistry
    {
        #region Constructors

        public InspectorRegistry() { }
        InspectorRegistry(IDictionary<InspectorIdentity, IInspector> registry) : base(registry) { }

        #endregion
        #region Registration

        public override void Register(IInspector inspector)
        {
            // A duplicate Id throws before the dictionary, the log or the event is touched.
            if (m_registry.ContainsKey(inspector.Id))
            {
                throw new AlreadyRegisteredException(
                    $"Inspector with id {inspector.Id} is already registered"
                );
            }

            m_registry[inspector.Id] = inspector;
            RhinoCode.Logger.Info($"Inspector Registered: {inspector.Id}");
            OnRegistered(inspector);
        }

        #endregion
        #region Filtering

        public override InspectorRegistry WherePasses(InspectorSpec inspectorSpec)
        {
            if (inspectorSpec is null)
            {
                throw new ArgumentNullException(nameof(inspectorSpec));
            }

            // Builds a separate registry from the matches. Entries added to this one later do not
            // appear in the result.
            return new InspectorRegistry(m_registry.Values
                .Where(q => inspectorSpec.Matches(q.Id))
                .ToDictionary(s => s.Id)
            );
        }

        public override InspectorRegistry WherePasses(Func<IInspector, bool> predicate)
        {
            if (predicate == null)
            {
                throw new ArgumentNullException(nameof(predicate));
            }

            return new InspectorRegistry(m_registry.Values
                .Where(q => predicate(q))
                .ToDictionary(s => s.Id)
            );
        }

        public override InspectorRegistry OfType<T>()
        {
            return new InspectorRegistry(m_registry.Values
                .Where(q => q is T)
                .ToDictionary(s => s.Id)
            );
        }

        #endregion
        #region Processing

        /// <summary>
        /// The spec is passed down the chain. If A maps x to y, B receives y, and the caller gets
        /// B's result. On the first false the loop stops, and overrideSpec holds what that
        /// inspector set. With no inspectors the result is true and overrideSpec is the input spec.
        /// </summary>
        public bool InspectPackage(PackageSpec spec, out PackageSpec overrideSpec)
        {
            overrideSpec = spec;
            var success = true;
            foreach (var inspector in Query())
            {
                success = inspector.InspectPackage(spec, out overrideSpec);

                if (success)
                {
                    spec = overrideSpec;
                }
                else
                {
                    break;
                }
            }

            return success;
        }

        /// <summary>
        /// Any single inspector returning false vetoes the run, and the inspectors after it are not
        /// asked.
        /// </summary>
        public bool InspectBefore(Code code, RunContext context)
        {
            var success = true;
            foreach (var inspector in Query())
            {
                success = inspector.InspectBefore(code, context);

                if (!success)
                {
                    break;
                }
            }

            return success;
        }

        /// <summary>
        /// Runs with no early exit, so every inspector is notified.
        /// </summary>
        public void InspectAfter(Code code, RunContext context)
        {
            foreach (var inspector in Query())
            {
                inspector.InspectAfter(code, context);
            }
        }

        public void InspectException(Code code, RunContext context, Exception ex)
        {
            foreach (var inspector in Query())
            {
                inspector.InspectException(code, context, ex);
            }
        }
        #endregion
    }
}
