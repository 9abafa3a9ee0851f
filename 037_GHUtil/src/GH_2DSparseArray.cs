/*
 * Stores values on a sparse integer grid. An outer dictionary maps each x to a column, and each
 * column holds its y indices and values in two parallel lists that are searched linearly. Reading
 * a missing cell throws unless ValueProvider is set. If it is set, the provider computes the
 * value, the value is stored and then returned, so reads can add entries. Writes either overwrite
 * an existing cell or append a new one.
 */
using System;
using System.Collections.Generic;

namespace GH_Util
{
	public class GH_2DSparseArray<T>
	{
		public delegate T ValueDelegate(int x, int y);

		private System.Collections.Generic.Dictionary<int, GH_SparseArrayColumn> m_x = new System.Collections.Generic.Dictionary<int, GH_2DSparseArray<T>.GH_SparseArrayColumn>();

		/// <summary>
		/// When null, reading a missing cell throws IndexOutOfRangeException instead of computing
		/// and caching a value.
		/// </summary>
		private ValueDelegate m_delegate;
		public ValueDelegate ValueProvider
		{
			get { return m_delegate; }
			set { m_delegate = value; }
		}

		public bool ContainsIndex(int x, int y)
		{
			if (!m_x.ContainsKey(x))
				return false;
			
			GH_SparseArrayColumn c = m_x[x];
			return c.ContainsIndex(y);
		}

		/// <summary>
		/// Computed values are cached: on an empty array with a provider, reading [3,5] calls the
		/// provider once and stores the result, and a later read of [3,5] returns the stored value
		/// without calling it.
		/// </summary>
		public T this[int x, int y] 
		{
			get 
			{
				T t;
				GH_SparseArrayColumn arr;

				if (!m_x.TryGetValue(x, out arr))
				{
					if ( m_delegate == null )
						throw new IndexOutOfRangeException("x index does not exist");

					t = m_delegate(x, y);
					m_x.Add(x, new GH_SparseArrayColumn(y, t));
					return t;
				}
				// Position of y in the column's parallel lists, or -1 when y is absent.
				int index = arr.Find(y, out t);
				if (index >= 0)
				{
					return arr.Values[index];
				}
				else
				{
					if (m_delegate == null)
						throw new IndexOutOfRangeException("y index does not exist");
					
					t = m_delegate(x, y);
					arr[y] = t;
					return t;
				}
				
			} 
			set 
			{
				GH_SparseArrayColumn arr;
				if (m_x.TryGetValue(x, out arr))
				{
					arr[y] = value;
				}
				else
				{
					m_x.Add(x, new GH_SparseArrayColumn(y, value) );
				}
			}
		}

		public void Remove(int x)
		{
			m_x.Remove(x);
		}

		/// <summary>
		/// An absent x or y is ignored; removing a column's last y leaves an empty column under x.
		/// </summary>
		public void Remove(int x, int y)
		{
			if (!m_x.ContainsKey(x))
				return;
			m_x[x].Remove(y);
		}

		public void Clear()
		{
			m_x.Clear();
		}

		public System.Collections.Generic.List<GH_2DIndex> AllIndices( )
		{
			// Starts with room for 1000 entries, trimmed once filled.
			List<GH_2DIndex> lst = new List<GH_2DIndex>(1000);
			
			foreach (int x in m_x.Keys)
			{
				GH_SparseArrayColumn arr = m_x[x];
				for (int i = 0; i < arr.Count; i ++)
				{
					lst.Add( new GH_2DIndex(x, arr.Indices[i]) );
				}
			}

			lst.TrimExcess();
			return lst;
		}


		/// <summary>
		/// Entry i of m_index pairs with entry i of m_value, so every change must touch both lists
		/// at the same position.
		/// </summary>
		class GH_SparseArrayColumn
		{
			public GH_SparseArrayColumn()
			{
				m_index = new List<int>(4);
				m_value = new List<T>(4);
			}

			public GH_SparseArrayColumn(int initial_capacity)
			{
				if (initial_capacity < 0)
					throw new InvalidOperationException("Initial capacity cannot be negative.");

				m_index = new List<int>(initial_capacity);
				m_value = new List<T>(initial_capacity);
			}

			public GH_SparseArrayColumn(int new_y, T new_t)
			{
				m_index = new List<int>(4);
				m_value = new List<T>(4);
				m_index.Add(new_y);
				m_value.Add(new_t);
			}

			public int Count
			{
				get { return m_index.Count; }
			}


			public int Capacity
			{
				get { return m_index.Capacity; }
				// Sets both lists so their capacities stay equal.
				set { m_index.Capacity = value;
					  m_value.Capacity = value;
				}
			}

			public T this [int index]
			{
				get
				{
					for (int i = 0; i < m_index.Count; i++)
					{
						if (m_index[i] == index)
							return m_value[i];
					}

					throw new IndexOutOfRangeException(string.Format("Vertical index ({0})is not defined.", index) );
				}

				set
				{
					// Overwrites the first match or appends, so y stays unique when added only
					// through this setter and the single-entry constructor.
					for (int i = 0; i < m_index.Count; i++)
					{
						if (m_index[i] == index)
						{
							m_value[i] = value;
							return;
						}
					}
					m_index.Add(index);
					m_value.Add(value);
				}
			}

			public System.Collections.Generic.List<int> Indices
			{
				get { return m_index; }
			
			}

			public System.Collections.Generic.List<T> Values
			{
				get { return m_value; }
			}

			
			public bool ContainsIndex(int index)
			{
				for (int i = 0; i < m_index.Count; i ++)
				{
					if (m_index[i] == index)
						return true;
				}
				return false;
			}

			public int Find(int index)
			{
				for (int i = 0; i < m_index.Count; i++)
				{
					if (m_index[i] == index)
						return i;
				}
				return -1;
			}

			public int Find(int index, out T value)
			{
				value = default(T);
				for (int i = 0; i < m_index.Count; i++)
				{
					if (m_index[i] == index)
					{
						value = m_value[i];
						return i;
					}
				}
				return -1;
			}

			/// <summary>
			/// Removes from both lists to keep the pairing aligned.
			/// </summary>
			public void RemoveAt(int index)
			{
				m_index.RemoveAt(index);
				m_value.RemoveAt(index);
			}

			public void Remove(int index)
			{
				for (int i = 0; i < m_index.Count; i ++)
				{
					if (m_index[i] == index)
					{
						RemoveAt(i);
						return;
					}
				}
			}
			private System.Collections.Generic.List<int> m_index;
			private System.Collections.Generic.List<T> m_value;
		}

	}
}
