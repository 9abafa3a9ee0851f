/*
 * Holds an unordered set of parameters that share one conversion direction, and lets callers look
 * them up by name. The parameters live in a HashSet, but Contains, TryGet and Except match on
 * Name, so two entries with the same name can coexist if the set treats them as distinct.
 * Signature is recomputed on each read: the parameters' own signatures are concatenated in
 * enumeration order and the text is passed to StorageCharData.ComputeSignature. Equality compares
 * the Parameters sequences element by element, and the hash code combines member hashes with XOR.
 */
using Rhino.Runtime.Code.Storage;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Rhino.Runtime.Code.Execution
{
    public abstract class ParamSet<TParam> : IParamSet, IEnumerable<TParam> where TParam : Param
    {
        /// <summary>
        /// Example: parameters with signatures "A" and "B" produce the signature of the text "AB".
        /// An empty sequence passes an empty string.
        /// </summary>
        public static string ComputeSignature(IEnumerable<TParam> parameters)
        {
            var text   = new StringBuilder();
            foreach (var param in parameters)
            {
                text.Append(param.Signature);
            }
            return StorageCharData.ComputeSignature(text.ToString());
        }

        public ConvertDirection Direction { get; }
        readonly protected HashSet<TParam>
          m_params = new HashSet<TParam>();


        IEnumerable<Param> IParamSet.Parameters
        {
            get { return this.Parameters; }
        }
        public IEnumerable<TParam> Parameters
        {
            // Returns a new list on each read, so callers can hold it while the set changes.
            get { return m_params.ToList(); }
        }
        public bool HasParams
        {
            get { return m_params.Any(); }
        }
        public int Count
        {
            get { return m_params.Count; }
        }
        public string Signature
        {
            get { return ComputeSignature(m_params); }
        }


        public ParamSet(ConvertDirection direction)
        {
            this.Direction = direction;
        }
        /// <summary>
        /// The set is built from the given sequence, and duplicates under the parameters' own
        /// equality collapse to one entry.
        /// </summary>
        public ParamSet(IEnumerable<TParam> parameters, ConvertDirection direction)
        {
            this.m_params = new HashSet<TParam>(parameters);
            this.Direction = direction;
        }


        public bool Contains(string name)
        {
            return m_params.Any(p => p.Name == name);
        }
        /// <summary>
        /// Matches on the item's Name only, not on its reference or full equality.
        /// </summary>
        public bool Contains(TParam item)
        {
            return m_params.Any(p => p.Name == item.Name);
        }
        bool IParamSet.TryGet(string name, out Param param)
        {
            TParam p; if (TryGet(name, out p)) { param = p; return true; }
            param = null; return false;
        }
        /// <summary>
        /// Returns the first parameter with the given name in set order. When none matches, param
        /// gets the default value and the result is false.
        /// </summary>
        public bool TryGet(string name, out TParam param)
        {
            var p = m_params.FirstOrDefault(o => o.Name == name);
            if (p != default(TParam)) { param = p; return true; }
            param = default(TParam); return false;
        }
        IEnumerable<Param> IParamSet.Except(IParamSet paramSet)
        {
            return Except(paramSet);
        }
        /// <summary>
        /// Evaluated lazily: nothing is checked until the result is enumerated, and each name is
        /// tested against paramSet at that moment.
        /// </summary>
        public IEnumerable<TParam> Except(IParamSet paramSet)
        {
            foreach (var param in m_params)
            {
                if (!paramSet.Contains(param.Name))
                    yield return param;
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
        public IEnumerator<TParam> GetEnumerator()
        {
            return m_params.GetEnumerator();
        }

        protected virtual void OnParamsChanged()
        {}
        #region Object Equality

        public static bool operator != (ParamSet<TParam> left, ParamSet<TParam> right)
        {
            return !(left == right);
        }

        public static bool operator == (ParamSet<TParam> left, ParamSet<TParam> right)
        {
            if (left is null) return (right is null);

            return left.Equals(right);
        }

        public virtual bool Equals(ParamSet<TParam> other)
        {
            if (other is null) { return false; }

            return this.Parameters.SequenceEqual(other.Parameters);
        }

        public override bool Equals(object obj)
        {
            if (obj is null) return false;
            if (this is object && this == obj) return true;

            return this.Equals(obj as ParamSet<TParam>);
        }
        /// <summary>
        /// XOR makes the hash independent of order. An empty set, or a set of only null members,
        /// gives 0.
        /// </summary>
        public override int GetHashCode()
        {
            int hash = 0;
            foreach (var param in m_params) hash ^= param?.GetHashCode() ?? 0;
            return hash;
        }

        #endregion
    }
}
