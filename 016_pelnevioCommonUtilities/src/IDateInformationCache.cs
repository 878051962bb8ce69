/*
 * Declares per-date lookup; IndexerName names the indexer's getter get_DateInfo, which pairs with
 * the declared get_DateInfoCount.
 */
using System;
using System.Runtime.CompilerServices;

namespace pelnevio.Common.Utilities
{
	public interface IDateInformationCache
	{
	    [IndexerName("DateInfo")]
		System.Collections.IEnumerable this[System.DateTime dateOfInterest] { get; }

		int get_DateInfoCount(System.DateTime dateOfInterest);
	}
}
