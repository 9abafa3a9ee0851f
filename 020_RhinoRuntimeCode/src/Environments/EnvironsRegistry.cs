using System;
using System.Collections.Generic;
using System.Linq;
using JetBrains.Annotations;
using Rhino.Runtime.Code.Registry;

namespace Rhino.Runtime.Code.Environments
{
    public class EnvironsRegistry : SimpleRegistry<IEnvirons, EnvironsIdentity, EnvironsSpec, EnvironsRegistry>
    {
        public EnvironsRegistry()
        {
        }

        private EnvironsRegistry([NotNull] IDictionary<EnvironsIdentity, IEnvirons> registry)
            : base(registry)
        {
        }

        /// <summary>
        /// Registering again with the same id and the same runtime type does nothing: nothing is
        /// logged and no event is raised.
        /// </summary>
        public override void Register(IEnvirons environs)
        {
            if (m_registry.TryGetValue(environs.Id, out var registeredEnvirons))
            {
                // The same id with a different implementation type is rejected.
                if (environs.GetType() != registeredEnvirons.GetType())
                    throw new
                        AlreadyRegisteredException($"Package Environ with id {environs.Id} is already registered");
            }
            else
            {
                // Only a new id is stored, logged and announced through OnRegistered.
                m_registry[environs.Id] = environs;
                RhinoCode.Logger.Info($"Package Environ Registered: {environs.Id}");
                OnRegistered(environs);
            }
        }

        /// <summary>
        /// Each filter builds a new registry through the private constructor and leaves this one
        /// unchanged. Entries are re-keyed by their Id.
        /// </summary>
        public override EnvironsRegistry WherePasses(EnvironsSpec environSpec)
        {
            if (environSpec == null)
                throw new ArgumentNullException(nameof(environSpec));

            // Keeps each environs whose identity the spec matches, so Any-style specs can select
            // broadly and specific ones narrowly.
            return new EnvironsRegistry(
                m_registry.Values
                    .Where(s => environSpec.Matches(s.Id))
                    .ToDictionary(s => s.Id));
        }

        public override EnvironsRegistry WherePasses(Func<IEnvirons, bool> predicate)
        {
            if (predicate == null)
                throw new ArgumentNullException(nameof(predicate));

            return new EnvironsRegistry(m_registry.Values.Where(s => predicate(s)).ToDictionary(s => s.Id));
        }

        public override EnvironsRegistry OfType<T>()
        {
            // Filters on the runtime type of each environs with an is-check.
            return new EnvironsRegistry(m_registry.Values.Where(s => s is T).ToDictionary(s => s.Id));
        }
    }
}
