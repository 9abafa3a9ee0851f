/*
 * Storage site that yields a typed storage for loading or storing at a URI.
 */
using System;

namespace Rhino.Runtime.Code.Storage
{
	public interface IStorageSite<out TStorage> : IStorageSite where TStorage : IStorage
	{
		TStorage Load(Uri uri);

		TStorage Store(Uri uri);
	}
}
