/*
 * Holds compile guards as a set in which each identifier appears at most once, because
 * CompileGuard equality and hashing use only the identifier. Adding a guard whose identifier is
 * already present returns false and keeps the earlier instance and its value.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code.Execution
{
    public class CompileGuardCollection : IEnumerable<CompileGuard>
    {
        protected readonly HashSet<CompileGuard> m_guards;

        public CompileGuardCollection()
        {
            m_guards = new HashSet<CompileGuard>();
        }

        public CompileGuardCollection(IEnumerable<CompileGuard> guards)
        {
            m_guards = new HashSet<CompileGuard>(guards);
        }

        public bool Contains(string identifier)
        {
            // Scans every guard instead of hashing. A null or blank identifier gives false here,
            // while Add and Remove by string throw from the CompileGuard constructor.
            return m_guards.Any(c => c.Identifier == identifier);
        }

        public bool Contains(CompileGuard guard)
        {
            return m_guards.Contains(guard);
        }

        public bool Add(string identifier)
        {
            return m_guards.Add(new CompileGuard(identifier));
        }

        public bool Add(CompileGuard guard)
        {
            return m_guards.Add(guard);
        }

        public bool Remove(string identifier)
        {
            // The new guard serves only as a lookup key; its value does not matter because
            // equality compares identifiers.
            return m_guards.Remove(new CompileGuard(identifier));
        }

        public bool Remove(CompileGuard guard)
        {
            return m_guards.Remove(guard);
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public IEnumerator<CompileGuard> GetEnumerator()
        {
            // Order follows the underlying HashSet and is not guaranteed to match insertion order.
            return m_guards.GetEnumerator();
        }
    }
}
