/*
 * Disposable prompt context attached to a parent control for choosing storage to load or store,
 * optionally narrowed by one or more filters, or for picking a path.
 */
using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Storage
{
	public interface IStorageSiteContext<out TControl> : IDisposable
	{
		TControl Parent { get; }

		IStorage Load(string prompt);
		IStorage Load(IStorageFilter filter, string prompt);
		IStorage Load(IEnumerable<IStorageFilter> filters, string prompt);

		IStorage Store(string prompt, string title);
		IStorage Store(IStorageFilter filter, string prompt, string title);
		IStorage Store(IEnumerable<IStorageFilter> filters, string prompt, string title);
		
		Uri GetPath(string prompt);
	}
}
