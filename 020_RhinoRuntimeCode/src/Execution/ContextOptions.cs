/*
 * Holds build options as a mutable bag of object values keyed by string and reads them back with
 * type checks. It can be built from or merged with a ReadOnlyContextOptions, can be turned into
 * one, and enumerates only its keys.
 */
using System.Collections;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Represents the base class for supporting <see cref="BuildContext"/> options.
/// </summary>
public class ContextOptions : IEnumerable<string>
{
	protected readonly IDictionary<string, object> m_params;

	public ContextOptions()
	{
		m_params = new Dictionary<string, object>();
	}

	public ContextOptions(IDictionary<string, object> options)
	{
		// Copies the entries, so later changes to the passed dictionary do not show here.
		m_params = new Dictionary<string, object>(options);
	}

	// ctors
	public ContextOptions(ContextOptions options)
	{
		m_params = new Dictionary<string, object>(options.m_params);
	}

	public ContextOptions(ReadOnlyContextOptions options)
	{
		m_params = new Dictionary<string, object>();
		Merge(options);
	}

	// indexer
	public object this[string key]
	{
		get => m_params[key];
		set => m_params[key] = value;
	}

	// methods
	public T Get<T>(string key)
	{
		if (TryGet(key, out T value)) return value;
		throw new KeyNotFoundException();
	}

	public T Get<T>(string key, T defaultValue)
	{
		return TryGet(key, out T value)
			? value
			: defaultValue;
	}

	/// <summary>
	/// Returns false when the key is missing, the value is null, or the stored value's runtime type
	/// is not assignable to T. No conversion is done, so a stored int read as long fails.
	/// </summary>
	public bool TryGet<T>(string key, out T value)
	{
		value = default;
		if (!m_params.TryGetValue(key, out var v)
			|| v is null
			|| !typeof(T).IsAssignableFrom(v.GetType())) return false;

		value = (T)v;
		return true;
	}

	public void Set(string key)
	{
		Set(key, true);
	}

	public void Set(string key, object value)
	{
		m_params[key] = value;
	}

	/// <summary>
	/// Stores false rather than removing the key, so the key still appears in enumeration.
	/// </summary>
	public void UnSet(string key)
	{
		Set(key, false);
	}

	/// <summary>
	/// Uses Add, so a key already present here throws instead of being overwritten.
	/// </summary>
	public void Merge(ContextOptions options)
	{
		foreach (var pair in options.m_params)
			m_params.Add(pair.Key, pair.Value);
	}

	public void Merge(ReadOnlyContextOptions options)
	{
		// ReSharper disable once UnusedVariable
		foreach (var key in options)
			// ReSharper disable once ConditionIsAlwaysTrueOrFalseAccordingToNullableAPIContract
			m_params.Add(key, options[key]);
	}

	/// <summary>
	/// The result wraps this object's dictionary without copying it, so later Set calls show
	/// through it.
	/// </summary>
	public ReadOnlyContextOptions ToReadOnlyContextOptions()
	{
		// ReSharper disable once ConditionIsAlwaysTrueOrFalseAccordingToNullableAPIContract
		return new(m_params);
	}

	// ---- inherited methods ----

	IEnumerator IEnumerable.GetEnumerator()
	{
		return GetEnumerator();
	}

	public IEnumerator<string> GetEnumerator()
	{
		return m_params.Keys.GetEnumerator();
	}
}
