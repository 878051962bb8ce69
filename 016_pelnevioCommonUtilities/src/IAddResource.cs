/*
 * Declares a single method that adds a resource identified by a URI.
 */
using System;

namespace pelnevio.Common.Utilities
{
	public interface IAddResource
	{
	    void AddResource(Uri uri);
	}
}
