/*
 * Parameter collection that raises ParametersChanged on change, supports lookup and removal by id,
 * and offers bulk add and set.
 */
using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Execution
{
	public interface IParamCollection : ICollection<Param>
	{
		event EventHandler ParametersChanged;

		string Signature { get; }
		bool HasParams { get; }

		IEnumerable<Param> Parameters { get; }

		void Add(string paramId, Type type);
		void Add(IEnumerable<Param> items);

		void Set(IEnumerable<Param> items);

		bool Remove(string paramId);

		bool TryGet(string paramId, out Param param);
	}
}
