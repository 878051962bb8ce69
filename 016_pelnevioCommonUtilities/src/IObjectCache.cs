/*
 * Declares a string-keyed object cache with lookup, an indexer, removal, and Set and
 * AddOrGetExisting methods that take expiry times.
 */
using System;

namespace pelnevio.Common.Utilities
{
	public interface IObjectCache
	{
		void Set(string key, object obj, DateTimeOffset evictionTime);


		object Get(string key);

		bool Contains(string key);

		object AddOrGetExisting(string key, object value, DateTimeOffset absoluteExpiration);

		object this[string key] { get; set; }


		object Remove(string key);
	}
}
