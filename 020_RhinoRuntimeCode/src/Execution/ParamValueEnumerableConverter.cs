/*
 * Converts any enumerable into a new list of objects. Each non-null item goes through the item
 * converter, and the original item is kept when that converter declines it. Null items are copied
 * unchanged, so the result always has exactly as many elements as the source. Input that is not
 * enumerable fails, with a null target.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Execution;

public abstract class ParamValueEnumerableConverter : ParamValueCollectionConverter
{
	private readonly IParamValueConverter _itemConverter;

	private readonly bool _hasConverter;

	/// <summary>
	/// Built once from List&lt;&gt; and the Any parameter type. Cast instantiates its Type and
	/// casts the instance to IList, so each call returns a fresh list that no other call shares.
	/// </summary>
	private static readonly ParamType s_collectionType = ParamType.GenericFrom(typeof(List<>), new Type[1] { ParamType.Any.Type });

	public ParamValueEnumerableConverter(IParamValueConverter itemConverter, ParamConverterIdentity id)
		: base(id, ParamType.IEnumerableFrom(ParamType.Any), ParamType.Any)
	{
		_itemConverter = itemConverter;
		_hasConverter = true;
	}

	/// <summary>
	/// Unlike the first constructor, the element target type here comes from the item converter,
	/// and the accepted enumerable type comes from paramType.
	/// </summary>
	public ParamValueEnumerableConverter(IParamValueConverter itemConverter, ParamConverterIdentity id, ParamType paramType)
		: base(id, ParamType.IEnumerableFrom(paramType), itemConverter.TargetType)
	{
		_itemConverter = itemConverter;
		_hasConverter = true;
	}

	public override bool Cast(ConvertDirection direction, object data, out object target)
	{
		if (data is IEnumerable enumerable)
		{
			IList list = (IList)Activator.CreateInstance(s_collectionType.Type);
			IEnumerator enumerator = enumerable.GetEnumerator();
			// The enumerator is disposed in finally, as foreach would do, so iterator resources
			// are released even if an item conversion throws.
			try
			{
				while (enumerator.MoveNext())
				{
					object current = enumerator.Current;
					if (current == null)
					{
						list.Add(current);
					}
					else if (_hasConverter && _itemConverter.Cast(direction, current, out var convertedItem))
					{
						list.Add(convertedItem);
					}
					else
					{
						list.Add(current);
					}
				}
			}
			finally
			{
				if (enumerator is IDisposable disposable)
				{
					disposable.Dispose();
				}
			}
			target = list;
			return true;
		}
		target = null;
		return false;
	}
}
