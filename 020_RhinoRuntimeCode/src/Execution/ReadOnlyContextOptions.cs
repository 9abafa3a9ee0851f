/*
 * Gives read-only, type-checked access to option values keyed by string and enumerates their keys.
 * Instances wrap their source dictionary rather than copying it.
 */
using System.Collections;
using System.Collections.ObjectModel;

namespace Rhino.Runtime.Code.Execution;

/// <summary>
/// Represents the base class for supporting read-only <see cref="BuildContext"/> options.
/// </summary>
public class ReadOnlyContextOptions : IEnumerable<string>
{
	/// <summary>
	/// Shared instance backed by an empty dictionary.
	/// </summary>
	public static ReadOnlyContextOptions Empty { get; } = new();

	protected readonly IReadOnlyDictionary<string, object> m_params;

	// default ctor
	private ReadOnlyContextOptions()
	{
		// ReSharper disable once ConditionIsAlwaysTrueOrFalseAccordingToNullableAPIContract
		m_params = new ReadOnlyDictionary<string, object>(
			new Dictionary<string, object>());
	}

	// ctors
	public ReadOnlyContextOptions(IDictionary<string, object> options)
	{
		// ReSharper disable once ConditionIsAlwaysTrueOrFalseAccordingToNullableAPIContract
		m_params = new ReadOnlyDictionary<string, object>(options);
	}

	/// <summary>
	/// Shares the same dictionary as options rather than copying it.
	/// </summary>
	public ReadOnlyContextOptions(ReadOnlyContextOptions options)
	{
		m_params = options.m_params;
	}

	// indexer
	public object this[string key] => m_params[key];

	// methods
	public T Get<T>(string key)
	{
		// Any failure, including a value whose type is not assignable to T, throws
		// KeyNotFoundException.
		if (m_params.TryGetValue(key, out var v)
			&& v is not null
			&& typeof(T).IsAssignableFrom(v.GetType()))
			return (T)v;

		throw new KeyNotFoundException();
	}

	/// <summary>
	/// A missing key, a null stored value, or a type mismatch each return defaultValue.
	/// </summary>
	public T Get<T>(string key, T defaultValue)
	{
		if (m_params.TryGetValue(key, out var v)
			&& v is not null
			&& typeof(T).IsAssignableFrom(v.GetType()))
			return (T)v;

		return defaultValue;
	}

	IEnumerator IEnumerable.GetEnumerator()
	{
		return GetEnumerator();
	}

	public IEnumerator<string> GetEnumerator()
	{
		return m_params.Keys.GetEnumerator();
	}
}
