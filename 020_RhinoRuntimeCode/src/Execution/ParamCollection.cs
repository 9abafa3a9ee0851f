using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// Describes a set of parameters.
    /// </summary>
    public abstract class ParamCollection : IParamCollection, IEquatable<ParamCollection>
    {
        /// <summary>
        /// Generates a hash signature of parameters.
        /// </summary>
        public static string ComputeSignature(IEnumerable<Param> parameters)
        {
            // Parameter signatures are concatenated in dictionary enumeration order before
            // hashing, so that order affects the result.
            StringBuilder dataString = new StringBuilder();
            foreach (Param param in parameters)
            {
                dataString.Append(param.Signature);
            }
            return StorageCharData.ComputeSignature(dataString.ToString());
        }

        /// <summary>
        /// Occurs when parameters are updated.
        /// </summary>
        public event EventHandler ParametersChanged;

        /// <summary>
        /// Gets a hash signature of the current parameters.
        /// </summary>
        public string Signature => ComputeSignature(m_params.Values);

        /// <summary>
        /// Gets whether this collection has any parameters.
        /// </summary>
        public bool HasParams => m_params.Any();

        /// <summary>
        /// Gets a copy of the list of parameters being requested.
        /// </summary>
        public IEnumerable<Param> Parameters => m_params.Values.ToList();

        /// <summary>
        /// Gets a copy of the list of names of the parameters being requested.
        /// </summary>
        public IEnumerable<string> Names => m_params.Values.Select(p => p.Name).ToList();

        /// <inheritdoc/>
        public int Count => m_params.Count;

        /// <inheritdoc/>
        public bool IsReadOnly { get; protected set; } = false;

#pragma warning disable
        /// <summary>
        /// Gets the current parameters.
        /// </summary>
        protected readonly Dictionary<string, Param> m_params = new Dictionary<string, Param>();
#pragma warning restore
        /// <summary>
        /// Initializes a new instance of the <see cref="ParamCollection"/>.
        /// </summary>
        public ParamCollection() { }

        /// <summary>
        /// Initializes a new instance of the <see cref="ParamCollection"/>.
        /// </summary>
        public ParamCollection(IEnumerable<Param> parameters)
        {
            foreach (var param in parameters)
            {
                // A later parameter with the same name overwrites an earlier one, and no change
                // event is raised here.
                m_params[param.Name] = param;
            }
        }

        /// <inheritdoc/>
        public bool Contains(Param item)
        {
            return m_params.ContainsKey(item.Name);
        }

        /// <inheritdoc/>
        public void Add(Param item)
        {
            // This overload keeps an existing entry of the same name and raises nothing. The other
            // Add overloads overwrite.
            if (!m_params.ContainsKey(item.Name))
            {
                m_params[item.Name] = item;
                OnParamsChanged();
            }
        }

        /// <inheritdoc/>
        public void Add(string name, Type type)
        {
            m_params[name] = new Param(name, type);
            OnParamsChanged();
        }

        /// <inheritdoc/>
        public void Add(IEnumerable<Param> items)
        {
            // An empty sequence raises no event. The sequence is enumerated twice.
            if (items.Any())
            {
                foreach (var item in items)
                {
                    m_params[item.Name] = item;
                }
                OnParamsChanged();
            }
        }

        /// <inheritdoc/>
        public void Set(IEnumerable<Param> items)
        {
            // Set raises the change event even when the result is empty or unchanged.
            m_params.Clear();
            foreach (var item in items)
            {
                m_params[item.Name] = item;
            }
            OnParamsChanged();
        }

        /// <inheritdoc/>
        public bool Remove(Param item)
        {
            // The lookup is by name only, so any parameter with that name is removed.
            if (m_params.ContainsKey(item.Name))
            {
                m_params.Remove(item.Name);
                OnParamsChanged();
                return true;
            }
            return false;
        }

        /// <inheritdoc/>
        public bool Remove(string name)
        {
            if (m_params.ContainsKey(name))
            {
                m_params.Remove(name);
                OnParamsChanged();
                return true;
            }
            return false;
        }

        /// <inheritdoc/>
        public void Clear()
        {
            // Clear raises the change event even when the collection is already empty.
            m_params.Clear();
            OnParamsChanged();
        }

        /// <inheritdoc/>
        public bool TryGet(string name, out Param param)
        {
            return m_params.TryGetValue(name, out param);
        }

        /// <inheritdoc/>
        public void CopyTo(Param[] array, int arrayIndex)
        {
            m_params.Values.CopyTo(array, arrayIndex);
        }

        /// <inheritdoc/>
        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <inheritdoc/>
        public IEnumerator<Param> GetEnumerator()
        {
            return m_params.Values.GetEnumerator();
        }

        /// <summary>
        /// Called when parameters changed.
        /// </summary>
        protected virtual void OnParamsChanged()
        {
            ParametersChanged?.Invoke(this, new EventArgs());
        }

        #region IEquatable Support


        /// <summary>
        /// Inequality operator.
        /// </summary>
        public static bool operator !=(ParamCollection left, ParamCollection right)
        {
            return !(left == right);
        }

        /// <summary>
        /// Equality operator.
        /// </summary>
        public static bool operator ==(ParamCollection left, ParamCollection right)
        {
            // Two nulls are equal, and a null left side is unequal to any instance.
            if (left is null)
            {
                if (right is null)
                {
                    return true;
                }
                return false;
            }
            return left.Equals(right);
        }

        /// <inheritdoc/>
        public bool Equals(ParamCollection other)
        {
            if (other is null)
            {
                return false;
            }
            // The comparison depends on order and uses each Param's own equality.
            return Parameters.SequenceEqual(other.Parameters);
        }

        /// <inheritdoc/>
        public override bool Equals(object obj)
        {
            return Equals(obj as ParamCollection);
        }

        /// <inheritdoc/>
        public override int GetHashCode()
        {
            // The hash is the dictionary's reference hash, so it does not follow the contents.
            return m_params.GetHashCode();
        }

        #endregion
    }
}
